' Fills in the status of every link and image on a page from a shared table of already-checked
' URLs. Each result is tallied as okay, redirect or error, and the page records the highest code
' seen. setUrls must supply the table before processItem runs, and lookups use the lowercased URL.
' The counters and the highest code belong to the instance and are guarded by countLock, because
' Parallel.ForEach calls testUrl from several threads.
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Collections.Concurrent

Namespace Indexer
Public Class ProcessLinks
    Implements iProcessor

Private _processorName As String = "links"
    Public ReadOnly Property processorName As String Implements iProcessor.processorName
    Get
        Return _processorName
    End Get
End Property

Private _ReportSummary As New List(Of LogSummaryItem)
Public Property ReportSummary As List(Of LogSummaryItem) Implements iProcessor.ReportSummary
    Get
        ' Built once on first read: the three items copy the counter values as they are at that
        ' moment, so later increments do not appear unless the list is replaced.
        If _ReportSummary.Count = 0 Then
            _ReportSummary.Add(New LogSummaryItem("Missing or error", logItemState.error, countError))
            _ReportSummary.Add(New LogSummaryItem("Redirected", logItemState.warning, countRedirect))
            _ReportSummary.Add(New LogSummaryItem("Okay", logItemState.success, countOkay))
        End If
        Return _ReportSummary
    End Get
    set(value As List(Of LogSummaryItem))
        _ReportSummary=value
    End Set
End Property

    Private intCounter As Integer = 0
    Private countLock As New Object
    Dim countOkay As Integer
    Dim countRedirect As Integer
    Dim countError As Integer

    ''' <summary>
    ''' Never reset between pages, so each page's linksStatus is the highest code seen across all
    ''' pages this instance has processed so far.
    ''' </summary>
    Dim maxResponseCode As Integer = 0


    Dim blnIsInitialised As Boolean = False
    Private Async Function Initialise(map As Maps.MapSettings) As Task
        blnIsInitialised = True
    End Function

    Public Async Function processItem(map As Maps.MapSettings, page As Url.pageUrlResponse) As Task Implements iProcessor.processItem
        
        If Not blnIsInitialised Then
            await Initialise(map)
        End If

        
        If Not page.links Is Nothing Then
            Parallel.ForEach(page.links, Sub(currentRow)
                                       testUrl(currentRow)
                                   End Sub)
        End If

        If Not page.images Is Nothing Then
            Parallel.ForEach(page.images, Sub(currentRow)
                                       testUrl(currentRow)
                                   End Sub)
        End If

        ' Parallel.ForEach returns only after every item has been tested, so the maximum is
        ' complete by this point.
        page.linksStatus = maxResponseCode

        
    End Function
    Private _Urls As New ConcurrentDictionary(Of String, Url.BasicLink)
    Public Sub setUrls(urls As ConcurrentDictionary(Of String, Url.BasicLink))
        _Urls = urls
    End Sub

    Private Function testUrl(item As Url.iUrl) As Boolean
        Dim urlItem As Url.BasicLink
        
        ' Keys are expected in lowercase; a URL missing from the table gets code 0 and "Not
        ' checked".
        If _Urls.TryGetValue(item.Url.toLower, urlItem) Then
            item.responseCode = urlItem.responseCode
            item.responseDescription = urlItem.responseDescription
            
        Else
            item.responseCode = 0
            item.responseDescription = "Not checked"
        End If
        incrementCounters(item.responseCode)

        SyncLock countLock
            If item.responseCode > maxResponseCode Then
                maxResponseCode = item.responseCode
            End If
        End SyncLock

    End Function

    Private Sub incrementCounters(ResponseCode As Integer)
        SyncLock countLock
            intCounter += 1
            Select Case ResponseCode
                ' Anything up to 200 counts as okay, including 0 for unchecked URLs; for example,
                ' 301 is a redirect and 404 an error.
                Case Is <= 200
                    countOkay += 1
                Case Is < 400
                    countRedirect += 1
                Case Is >= 400
                    countError += 1
            End Select
        End SyncLock
    End Sub

End Class
End Namespace
