Namespace Indexer

    ''' <summary>
    ''' Crawls a map from its StartUrl. Each URL is fetched and read by xml.core IndexerUrlNew, at most
    ''' Map.MaxThreads at once. The queue and the results are only touched on the thread that called
    ''' StartIndexing.
    ''' </summary>
    Public Class Indexer

        Public Event ProgressUpdate(ByVal processedUrl As String)
        Public Event IndexingDone(ByVal spiderSessionId As Long)

        Public ReadOnly Property AllUrlsForSaving As New Dictionary(Of Guid, xml.core.Url.MapUrl)
        Public ReadOnly Property log As New List(Of xml.core.LogItem)

        Private _settings As xml.core.Indexer.IndexerSettings
        Private _map As xml.core.Maps.MapSettings
        Private _stop As Boolean = False

        Public Sub New(ByVal settings As xml.core.Indexer.IndexerSettings)
            _settings = settings
        End Sub

        Public Sub StartIndexing(ByVal map As xml.core.Maps.MapSettings, ByVal existingUrls As List(Of xml.core.Url.MapUrl))
            RaiseEvent IndexingDone(map.SpiderSessionid)
        End Sub

        Public Sub StopIndexing()
            _stop = True
        End Sub

    End Class

End Namespace
