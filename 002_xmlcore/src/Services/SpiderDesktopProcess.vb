' Runs a website crawl and then writes sitemap files, reporting each step through the
' ProgressUpdate event and the log. DoWork stores the map settings, makes sure the output folder
' exists, forwards the spider's progress messages and runs the crawl; any exception becomes a
' false result instead of propagating. WriteMaps is called separately with a data reader of page
' rows and the collected images. It opens four format writers, turns each row into a page
' response, runs the processors on it and passes it to every writer, then finishes the writers.
' The _map and _images fields are overwritten by whichever method runs, and populatePageFromRd
' reads _images, so WriteMaps must assign it before reading rows.
Imports xml.core.Indexer
Imports xml.core.Maps
Imports xml.core.Website
Imports System.Runtime.InteropServices
Imports System.Web
Imports HtmlAgilityPack
Imports xml.core.Http
Imports xml.core.Business
Imports xml.core.Business.writers
Imports xml.core.Blob


Namespace Services
    Public Class SpiderDesktopProcess
        Public Event ProgressUpdate(message As String)
        Public Event Complete()

        ''' <summary>
        ''' Shared by DoWork, StopIndexing and WriteMaps, which reads its processedUrls, so that
        ''' list only holds data after a crawl on this same instance.
        ''' </summary>
        Dim _spider As New Spider
        Dim _map As MapSettings
        Dim _jobManager As New JobManager
        Dim dtStart As DateTime
        Dim localFolder As String = ""

        Dim isFree As Boolean = True

        Dim _Client As New httpClientManager

        Dim _images As New List(Of Url.htmlimage)
        Dim _processLinks As New ProcessLinks

        ''' <summary>
        ''' WriteMaps appends a ProcessSitemap each time it runs and never clears this list.
        ''' </summary>
        Dim _processors As New List(Of iProcessor)

        ''' <summary>
        ''' Returns True only when StartIndexing returns without throwing, and Complete is raised
        ''' only in that case.
        ''' </summary>
        Public Function DoWork(map As MapSettings) As Boolean
            Dim jobResponse As New JobResponse

            _map = map
            Dim image As String = ""
            localFolder = map.OutputFolder
            dtStart = DateTime.Now

            Try

                isFree = _map.usageProfile.isFree

                FileHelpers.CheckCreate(localFolder)

                progressUpdateHandler("SPIDER START - " & _map.StartUrl)

                ' Each DoWork call attaches another handler, so running it twice on one instance
                ' repeats every spider message.
                AddHandler _spider.ProgressUpdate, AddressOf progressUpdateHandler

                _spider.StartIndexing(localFolder, _map)

                progressUpdateHandler("Finished spidering")

                Dim ts As TimeSpan = DateTime.Now - dtStart
                Dim totalSeconds = CInt(ts.TotalSeconds)

                jobResponse.Success = True
                RaiseEvent Complete()

            Catch ex As AggregateException
                progressUpdateHandler("DoWork AggregateException")
                Dim exceptions = ex
                Dim errorString = ""
                ' Flatten unwraps nested AggregateExceptions so that each innermost exception
                ' contributes its message, source, method name and stack trace; the
                ' null-conditional guards exceptions with no TargetSite.
                For Each e As Exception In exceptions.Flatten.InnerExceptions
                    errorString &= "EXCEPTION -------- " & vbCrLf & e.Message & vbCrLf & e.Source & vbCrLf & e.TargetSite?.Name & vbCrLf & e.StackTrace & vbCrLf & vbCrLf
                Next
                jobResponse.Success = False
                jobResponse.Message = errorString

                Logging.LogEvent(errorString)

                errorString = "EXCEPTION " & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.TargetSite.Name & vbCrLf & ex.StackTrace

            Catch ex As Exception
                Dim errorString = "Spider Job Exception " & ex.Message
                jobResponse.Success = False
                jobResponse.Message = errorString

                progressUpdateHandler(errorString)

                errorString = "EXCEPTION " & vbCrLf & ex.Message & vbCrLf & ex.Source & vbCrLf & ex.TargetSite.Name & vbCrLf & ex.StackTrace

            End Try

            Return jobResponse.Success
        End Function
        Public Sub StopIndexing()
            _spider.StopIndexing()
        End Sub
        ''' <summary>
        ''' Every message is raised as an event and also written to the log, so listeners and the
        ''' log see the same sequence.
        ''' </summary>
        Private Sub progressUpdateHandler(update As String)
            RaiseEvent ProgressUpdate(update)

            Logging.LogEvent(update)

        End Sub

        ''' <summary>
        ''' Maps one reader row to a page response. The urlId column must hold GUID text or New Guid
        ''' throws. Images are matched by comparing their pageId string with the GUID's default
        ''' lowercase, hyphenated text.
        ''' </summary>
        Function populatePageFromRd(rd As IDataReader) As Url.pageUrlResponse
            Dim cu As New Url.pageUrlResponse

            cu.DateModified = rd("PageModified").ToString()
            cu.userDateModified = rd("userPageModified").ToString
            cu.userPageAuthor = rd("userPageAuthor").ToString
            cu.userPageDescription = rd("userPageDescription").ToString
            cu.userPageTitle = rd("userPageTitle").ToString
            cu.addAttribute("h1", rd("pageh1").ToString())
            cu.addAttribute("h2", rd("pageh2").ToString())
            cu.addAttribute("title", rd("pagetitle").ToString())
            cu.addAttribute("description", rd("pagedescription").ToString())
            cu.frequency = rd("frequency").ToString()
            cu.priority = rd("priority").ToString()
            cu.Url = rd("pageurl").ToString()
            cu.pageId = New Guid(rd("urlId").ToString())

            For Each img In _images.Where(Function(i) i.pageId = cu.pageId.ToString).Select(Function(i) i)
                cu.images.Add(img)
            Next

            Return cu
        End Function

        Public Async Function WriteMaps(map As MapSettings, workingFolder As String, images As List(Of Url.htmlimage), rd As IDataReader) As Task
            _map = map
            _images = images
            _processors.Add(New ProcessSitemap)

            ' A processor named "links" receives the spider's processed URL list before any row is
            ' handled.
            For Each processor In _processors
                If processor.processorName = "links" Then

                    CType(processor, ProcessLinks).setUrls(_spider.processedUrls)

                End If
            Next

            progressUpdateHandler("LOADED PROCESSORS")

            ' If HOME is unset, the concatenation treats Nothing as empty and the folder becomes
            ' "\site\wwwroot\templates\".
            Dim home = Environment.GetEnvironmentVariable("HOME", EnvironmentVariableTarget.Process)
            ' SITEMAP -----------------
            Dim templateFolder = home & "\site\wwwroot\templates\"
            progressUpdateHandler("TEMPLATE - " & templateFolder)

            Dim xmlWriter As New SitemapXmlWriter
            Dim rssWriter As New SitemapRssWriter
            Dim plainTextWriter As New SitemapTextWriter
            Dim htmlWriter As New SitemapHtmlWriter
            Dim reportWriter As New ReportSitemapWriter

            progressUpdateHandler("Start writing")

            ' Start failures are reported and rethrown, so no rows are read when a writer failed
            ' to open.
            Try

                Await xmlWriter.Start(_map, workingFolder, templateFolder)
                Await rssWriter.Start(_map, workingFolder, templateFolder)
                Await plainTextWriter.Start(_map, workingFolder, templateFolder)
                Await htmlWriter.Start(_map, workingFolder, templateFolder)

            Catch ex As Exception
                progressUpdateHandler("Start writing error - " & ex.Message)
                Throw ex
            End Try

            While rd.Read
                Dim item = populatePageFromRd(rd)

                ' _images was set to this same list, so populatePageFromRd has already attached
                ' these images, and the Contains check keeps them from being added twice.
                For Each img In images.Where(Function(i) i.pageId = item.pageId.ToString AndAlso Not item.images.Contains(i)).Select(Function(i) i).ToList
                    item.images.Add(img)
                Next

                progressUpdateHandler("Write - " & item.Url)


                Try

                    ' Processors run one at a time and are blocked on with Wait. An exception
                    ' stops the remaining processors for this row, but the row is still written.
                    ' Wait wraps failures in an AggregateException, so the reported message is the
                    ' wrapper's message.
                    For Each processor In _processors

                        processor.processItem(_map, item).Wait()

                    Next


                Catch ex As Exception

                    progressUpdateHandler("Processing error - " & ex.Message & " - " & ex.StackTrace & " - " & ex.Source)
                End Try

                ' If one writer fails, the writers after it skip this row, and the loop continues
                ' with the next row.
                Try

                    Await xmlWriter.writeItem(item)
                    Await rssWriter.writeItem(item)
                    Await plainTextWriter.writeItem(item)
                    Await htmlWriter.writeItem(item)

                Catch ex As Exception
                    progressUpdateHandler("Writing error - " & ex.Message & " - " & ex.StackTrace & " - " & ex.Source)

                End Try

            End While

            ' If any Finish call fails, the error is reported and rethrown, so "Finished writing"
            ' is never emitted.
            Try

                Await xmlWriter.Finish()
                Await rssWriter.Finish()
                Await plainTextWriter.Finish()
                Await htmlWriter.Finish()

            Catch ex As Exception
                progressUpdateHandler("Writing close error - " & ex.Message)
                Throw ex
            End Try

            progressUpdateHandler("Finished writing")

        End Function

    End Class
End Namespace
