' Prunes a crawled page before it is saved, as one iProcessor step that changes the page in place.
' It drops every attribute outside a fixed meta set, empties the image bag when the map settings
' exclude images, and rebuilds the link bag by response code. Nothing is awaited, so the task
' completes synchronously.
Imports System.Threading.Tasks

Namespace Indexer
''' <summary>
''' removes items from the link and attribute collections if they are not valid for saving (default)
''' </summary>
Public Class ProcessWebCleaner
    Implements iProcessor

    Private _processorName As String = "webcleaner"
    Private _ReportSummary As List(Of LogSummaryItem)
    Public ReadOnly Property processorName() As String Implements iProcessor.processorName
        Get
            Return _processorName
        End Get
    End Property
    Public Property ReportSummary() As List(Of LogSummaryItem) Implements iProcessor.ReportSummary
        Get
            Return _ReportSummary
        End Get
        Set(ByVal value As List(Of LogSummaryItem))
            _ReportSummary = value
        End Set
    End Property
    Public Async Function processItem(ByVal map As Maps.MapSettings, ByVal page As Url.pageUrlResponse) As Task Implements iProcessor.processItem

        Try

            ' Walking backward keeps the indexes of unvisited attributes valid as items are
            ' removed.
            For i As Integer = page.attributes.Count - 1 To 0 Step -1
                Dim a As xml.core.Url.attributeItem = page.attributes(i)
                Select Case a.propertyName
                    ' The match is case-sensitive, so "Title" is removed.
                    Case "h1", "title", "keywords", "description", "author"
                        'these are core attributes for meta data
                    Case Else
                        page.attributes.Remove(a)
                End Select
            Next

            If map.ImagesInclude = Maps.MapSettings.enumIncludeFeature.Exclude Then
                For i As Integer = page.images.Count - 1 To 0 Step -1
                    Dim m As Url.htmlimage = page.images(i)
                    ' TryTake removes an arbitrary item and overwrites m, so looping Count times
                    ' empties the bag.
                    page.images.TryTake(m)
                Next
            End If

            ' A new bag is built because ConcurrentBag cannot remove a given item; only response
            ' codes strictly above 200 survive, so 301 stays and 200 goes.
            page.links = New Concurrent.ConcurrentBag(Of Url.htmllink)(page.links.Where(Function(m) m.responseCode > 200))

        Catch ex As Exception
            Throw
        End Try


    End Function
End Class
End Namespace
