' Runs one crawl job from start to finish. It reads map settings from the job's JSON data, marks
' the job as processing, and crawls the start URL into a temp folder named after the session. It
' then post-processes the results: each crawled page goes through the processors and output
' writers, a JSON summary is written, the folder is zipped, and its files are uploaded under the
' session id before the temp folder is deleted. DoWork sets the shared fields (_map, _jobData,
' strFolderTemp, isFree and the spider's results), and the later steps read them, so DoWork must
' run first. The outcome is reported twice: the job status is set to Complete or Errored, and a
' JobResponse is returned.
Imports System.Collections.Generic
Imports System.Threading.Tasks

Imports xml.core.Http
Imports xml.core.Maps
Imports xml.core.Indexer
Imports xml.core.Website
Imports xml.core.Services.Emailer

Imports System.IO
Imports xml.core.Business
Imports Newtonsoft.Json
Imports xml.core.Url
Imports ICSharpCode.SharpZipLib.Zip
Imports xml.core.MapWriters
Imports xml.core.Business.writers

Namespace Services
    Public Class SpiderWebProcess
        Public Event ProgressUpdate(ByVal message As String)
        ''' <summary>
        ''' After StartIndexing returns, later steps read the crawl results from here: processedUrls
        ''' for the links processor, and TotalPagesParsed and TotalErrors for the stats and the
        ''' summary.
        ''' </summary>
        Private spider As New Spider
        Private _map As MapSettings
        Private jobManager As New JobManager
        Private _jobData As JobData
        Private dtStart As Date
        Private strFolderTemp As String = ""
        ''' <summary>
        ''' Starts as True and is overwritten from the usage profile in DoWork. When it is True, the
        ''' SEO titles and SEO report writers are skipped in all three phases: Start, writeItem and
        ''' Finish.
        ''' </summary>
        Private isFree As Boolean = True
        Private _Client As New httpClientManager
        Private processLinks As New ProcessLinks
        ''' <summary>
        ''' Filled in WriteEverything. Every page is fed to each processor here, and afterwards each
        ''' processor's ReportSummary is collected into the summary file by processorName.
        ''' </summary>
        Private _processors As New List(Of iProcessor)

        ''' <summary>
        ''' Runs the whole job in sequence: settings, status, temp folder, crawl, post-processing,
        ''' email, stats, and the Complete status. Any exception from these steps is caught,
        ''' recorded as the Errored status and returned as an unsuccessful JobResponse, so nothing
        ''' is thrown to the caller.
        ''' </summary>
        Public Async Function DoWork(JobData As JobData) As Task(Of JobResponse)
            Dim res As New JobResponse
            Trace.TraceInformation("Do work 222.")
            Me.dtStart = DateTime.Now

            Try
                _jobData = JobData

                ' MapSettings comes entirely from the JSON in JobData.Data. _map is used by the
                ' crawl, by every writer's Start and by every processor.
                _map = JsonConvert.DeserializeObject(Of MapSettings)(JobData.Data)
                Await jobManager.SetJobStatus(JobData.JobID, SpiderJobStatus.Processing)

                isFree = _map.usageProfile.isFree


                strFolderTemp = Path.GetTempPath()

                Trace.TraceInformation("Folder : " & strFolderTemp)
                FileHelpers.CheckCreate(strFolderTemp)

                ' Appends the session id to the system temp path. The crawl, the writers, the zip,
                ' the upload and the final delete all use this one folder.
                strFolderTemp &= "\" & _jobData.SessionId.ToString
                FileHelpers.CheckCreate(strFolderTemp)
                Trace.TraceInformation("Folder : " & strFolderTemp)

                Trace.TraceInformation("SPIDER START - " & _map.StartUrl)
                spider.StartIndexing(strFolderTemp, _map)
                Trace.TraceInformation("Finished spidering")

                ' Task.Wait wraps any failure from writing, zipping, uploading or deleting in an
                ' AggregateException. Those failures are therefore handled by the first Catch
                ' below, not the general one.
                doPostProcessing().Wait()
                Trace.TraceInformation("Finished post processing")

                res.Success = True
                res.Message = "success"

                Dim ts As TimeSpan = DateTime.Now - Me.dtStart
                ' Assigning the Double to an Integer rounds to the nearest whole number: 90.6
                ' seconds is stored as 91, and 90.5 is stored as 90 because ties go to the even
                ' number.
                Dim secondsTaken As Integer = ts.TotalSeconds

                ' Email failures are only logged. The session stats and the Complete status are
                ' still recorded after a failed send.
                Try
                    Dim _sitemapEmailer As New SitemapEmailer()
                    _sitemapEmailer.SendEmailReady(JobData.SessionId, JobData.EmailId, _map.StartUrl)
                    Trace.TraceInformation("Email sent")
                Catch ex As Exception
                    Trace.TraceInformation("Error sending email")
                    Trace.TraceInformation(ex.Message)
                End Try
                Await jobManager.UpdateSessionStats(Me._jobData.JobID, spider.TotalPagesParsed, 0, spider.TotalErrors, secondsTaken, 0)


                Trace.TraceInformation("Record updated 1")
                Await jobManager.SetJobStatus(JobData.JobID, SpiderJobStatus.Complete, "COMPLETE")
                Trace.TraceInformation("Record updated 2")
            Catch Xe As AggregateException
                Trace.TraceInformation("DoWork AggregateException")
                Dim strE As String = ""
                For Each ex As Exception In Xe.Flatten().InnerExceptions
                    strE &= "EXCEPTION -------- " & vbNewLine _
                        & ex.Message & vbNewLine _
                        & ex.Source & vbNewLine _
                        & ex.TargetSite?.Name & vbNewLine _
                        & ex.StackTrace & vbNewLine & vbNewLine
                Next
                res.Success = False
                res.Message = strE

                Trace.TraceInformation(strE)
                strE = "EXCEPTION " & vbNewLine _
                        & Xe.Message & vbNewLine _
                        & Xe.Source & vbNewLine _
                        & Xe.TargetSite.Name & vbNewLine _
                        & Xe.StackTrace & vbNewLine & vbNewLine
                jobManager.SetJobStatus(JobData.JobID, SpiderJobStatus.Errored, strE).Wait()

            Catch ex As Exception
                Dim strE As String = "Spider Job Exception " & ex.Message
                res.Success = False
                res.Message = strE

                Trace.TraceInformation(strE)
                strE = "EXCEPTION " & vbNewLine _
                        & ex.Message & vbNewLine _
                        & ex.Source & vbNewLine _
                        & ex.TargetSite.Name & vbNewLine _
                        & ex.StackTrace
                jobManager.SetJobStatus(JobData.JobID, SpiderJobStatus.Errored, strE).Wait()

            End Try

            Return res
        End Function
        ''' <summary>
        ''' The order matters. Outputs must exist before zipping, the folder must be uploaded before
        ''' it is deleted, and any exception stops the steps after it, including the delete.
        ''' </summary>
        Private Async Function doPostProcessing() As Task
            Trace.TraceInformation("Do post processing")
            Dim dtStart As DateTime = DateTime.Now

            Dim ts As TimeSpan = DateTime.Now - Me.dtStart
            Dim secondsTaken As Integer = ts.TotalSeconds


            Await WriteEverything(strFolderTemp)
            Trace.TraceInformation("Writing outputs complete")

            FileHelpers.ZipSitemapFolder(strFolderTemp)
            Trace.TraceInformation("Zip outputs complete")


            Await moveFilesToAzureStorage(strFolderTemp)
            Trace.TraceInformation("Move to Azure complete")

            Directory.Delete(strFolderTemp, True)
            Trace.TraceInformation("Delete temp files complete")

        End Function

        ''' <summary>
        ''' Works in phases: it prepares the processors, starts every writer, streams each stored
        ''' page through the processors and writers, finishes the writers, and then writes
        ''' data_summary.json.
        ''' </summary>
        Private Async Function WriteEverything(workingFolder As String) As Task

            Try
                _processors.Add(New ProcessLinks)
                _processors.Add(New ProcessSitemap)
                _processors.Add(New ProcessSEO)

                ' Only the processor named "links" gets the crawler's full set of processed URLs,
                ' and it gets them before any page is streamed.
                For Each proc As iProcessor In _processors

                    If proc.processorName = "links" Then
                        CType(proc, ProcessLinks).setUrls(Me.spider.processedUrls)
                    End If
                Next

                Trace.TraceInformation("LOADED PROCESSORS")

                '----------------------------------------------------------------------------------------
                'WRITERS

                Dim home As String = System.Environment.GetEnvironmentVariable("HOME", EnvironmentVariableTarget.Process)
                ' The templates are found from the HOME environment variable. For example, a HOME
                ' of D:\home gives D:\home\site\wwwroot\templates\.
                Dim templateFolder As String = home & "\site\wwwroot\templates\"
                Trace.TraceInformation("TEMPLATE - " & templateFolder)
                Dim sitemapXmlWriter As New SitemapXmlWriter()
                Dim sitemapRssWriter As New SitemapRssWriter()
                Dim sitemapTextWriter As New SitemapTextWriter
                Dim sitemapHtmlWriter As New SitemapHtmlWriter
                Dim reportSitemap As New ReportSitemapWriter
                Dim reportSeoTitles As New ReportSeoTitles
                Dim reportSeoWriter As New ReportSeoWriter
                Dim reportLinkWriter As New ReportLinkWriter
                Dim reportWriter As New ReportWriter

                Trace.TraceInformation("Start writing")

                ' If any writer fails to start, the error is logged and rethrown, so the job ends
                ' before any page is read.
                Try
                    Await sitemapXmlWriter.Start(Me._map, workingFolder, templateFolder)
                    Await sitemapRssWriter.Start(Me._map, workingFolder, templateFolder)
                    Await sitemapTextWriter.Start(Me._map, workingFolder, templateFolder)
                    Await sitemapHtmlWriter.Start(Me._map, workingFolder, templateFolder)
                    Await reportSitemap.Start(Me._map, workingFolder, templateFolder)

                    If isFree = False Then

                        Await reportSeoTitles.Start(Me._map, workingFolder, templateFolder)
                        Await reportSeoWriter.Start(Me._map, workingFolder, templateFolder)
                    End If

                    Await reportLinkWriter.Start(Me._map, workingFolder, templateFolder)
                    Await reportWriter.Start(Me._map, workingFolder, templateFolder)
                Catch ex As Exception
                    Trace.TraceInformation("Start writing error - " & ex.Message)
                    Throw ex
                End Try

                Dim jsonManager As New JsonStreamManager(workingFolder)
                jsonManager.StartReading()
                Trace.TraceInformation("Data file opened")

                ' Reads page records back, one at a time, from the working folder that the crawl
                ' was given. Each record is passed to every processor and then to every writer.
                While jsonManager.read
                    Dim currentPage As pageUrlResponse = jsonManager.currentPage
                    Trace.TraceInformation("Write - " & currentPage.Url)
                    ' An exception here skips the remaining processors for this page only. It is
                    ' logged, and the writers still run for the page.
                    Try
                        For Each Procssr In _processors
                            Await Procssr.processItem(Me._map, currentPage)
                        Next
                    Catch ex As Exception
                        Trace.TraceInformation("Processing error - " & ex.Message & " - " & ex.StackTrace & " - " & ex.Source)
                    End Try
                    ' A writer failure is logged and skips the remaining writers for this page.
                    ' The loop then moves on to the next page.
                    Try
                        Await sitemapXmlWriter.writeItem(currentPage)
                        Await sitemapRssWriter.writeItem(currentPage)
                        Await sitemapTextWriter.writeItem(currentPage)
                        Await sitemapHtmlWriter.writeItem(currentPage)
                        Await reportSitemap.writeItem(currentPage)
                        If isFree = False Then
                            Await reportSeoTitles.writeItem(currentPage)
                            Await reportSeoWriter.writeItem(currentPage)
                        End If
                        Await reportLinkWriter.writeItem(currentPage)
                        Await reportWriter.writeItem(currentPage)
                    Catch ex As Exception
                        Trace.TraceInformation("Writing error - " & ex.Message & " - " & ex.StackTrace & " - " & ex.Source)
                    End Try

                End While

                ' Finish runs once, after every page. Any failure here aborts the job, and the
                ' data file is closed before the failure is rethrown.
                Try
                    Await sitemapXmlWriter.Finish()
                    Await sitemapRssWriter.Finish()
                    Await sitemapTextWriter.Finish()
                    Await sitemapHtmlWriter.Finish()
                    Await reportSitemap.Finish()
                    If isFree = False Then
                        Await reportSeoTitles.Finish()
                        Await reportSeoWriter.Finish()
                    End If
                    Await reportLinkWriter.Finish()
                    Await reportWriter.Finish()

                    jsonManager.finishReading()
                Catch ex As Exception
                    Trace.TraceInformation("Writing close error - " & ex.Message)
                    jsonManager.finishReading()
                    Throw ex
                End Try

                Trace.TraceInformation("Finished writing")

                ' Only the processor names "seo", "links" and "sitemap" fill a summary section; a
                ' processor with any other name is ignored. PagesSpidered comes from the crawler
                ' rather than from the pages that were read back.
                Dim spiderReport As New SpiderReport
                spiderReport.PagesSpidered = Me.spider.TotalPagesParsed
                For Each Procssr In _processors
                    Select Case Procssr.processorName
                        Case "seo"
                            spiderReport.SEO = Procssr.ReportSummary
                        Case "links"
                            spiderReport.Links = Procssr.ReportSummary
                        Case "sitemap"
                            spiderReport.Sitemap = Procssr.ReportSummary
                        Case Else
                    End Select
                Next

                ' Written into the data subfolder, so the first upload loop in
                ' moveFilesToAzureStorage picks this file up.
                Dim strOutput As String = workingFolder & "\data\data_summary.json"
                Dim str As String = JsonConvert.SerializeObject(spiderReport)
                File.WriteAllText(strOutput, str)

                Trace.TraceInformation("Summary written")
            Catch ex As Exception
                Throw ex
            End Try


        End Function
        ''' <summary>
        ''' Uploads files through FileManager.PutFile, keyed by session id. The data subfolder and
        ''' the top-level folder are handled in separate passes.
        ''' </summary>
        Private Async Function moveFilesToAzureStorage(localTempFolder As String) As Task
            Dim strOutputFolder As String
            Dim fm As New MapWriters.FileManager

            Dim files As String() = Directory.GetFiles(localTempFolder & "\data\")
            For i = 0 To files.Length - 1
                Dim strF As String = files(i)
                strOutputFolder = _jobData.SessionId.ToString & "\data\" & Path.GetFileName(strF)
                Await fm.PutFile(strF, strOutputFolder)
            Next


            ' This pass sees only files directly in the session folder, so the data subfolder's
            ' files are not sent twice. For example, C:\tmp\abc\sitemap.xml becomes
            ' abc\sitemap.xml.
            files = Directory.GetFiles(localTempFolder)
            For i = 0 To files.Length - 1
                Dim strF As String = files(i)
                strOutputFolder = _jobData.SessionId.ToString & "\" & Path.GetFileName(strF)
                Await fm.PutFile(strF, strOutputFolder)
            Next

        End Function

    End Class
End Namespace
