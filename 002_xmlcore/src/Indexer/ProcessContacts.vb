' Collects contact details from crawled pages. Email and phone attributes, and any link matching a
' social-profile pattern, go into one locked dictionary keyed "email", "phone" or "social".
' Process walks the pages, matchSocial tests each link against the list from getPatterns, and
' addItem stores the result.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports System.Threading.Tasks
Imports System.Net.Http

Namespace Indexer
Public Class ProcessContacts
    


    Private _processedPages As New ConcurrentDictionary(Of String, Url.htmllink)
    Public ReadOnly Property LinksChecked As Integer
        Get
            Return _processedPages.Count
        End Get
        
    End Property
   
    
    Private httpClient As New HttpClient()
    Public Property ReportSummary As New List(Of LogSummaryItem)
   


    

    ''' <summary>
    ''' Keyed by kind, so it holds one value per key; addItem locks on it so concurrent callers
    ''' cannot interleave inserts.
    ''' </summary>
    Dim str As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private Sub addItem(key As String, value As String)
        SyncLock str

            ' First value wins: an email found on a later page is silently dropped rather than
            ' replacing the first.
            If Not str.ContainsKey(key) Then
                str.Add(key, value)
                Return
            End If

        End SyncLock
    End Sub


    Public Sub Process(map As Maps.MapSettings, pages As ConcurrentDictionary(Of String, Url.pageUrlResponse))


        For Each page In pages

            
            For Each attribute In page.Value.attributes
                If attribute.propertyName = "email" OrElse attribute.propertyName = "phone" Then
                    addItem(attribute.propertyName, attribute.propertyValue)
                End If


            Next

            For Each link In page.Value.links
                ' matchSocial yields Nothing when no pattern fits, and the IsNullOrEmpty test
                ' filters that out.
                dim i = matchSocial(link.Url)
                If Not String.IsNullOrEmpty(i) Then
                    addItem("social", i)
                End If
            Next

        Next

    End Sub
    Public Function getPatterns() As List(Of String)
        Return New List(Of String) From {
            "^(?:https?:)\/\/twitter\.com/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.facebook\.com/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.instagram\.com/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.linkedin\.com/company/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.linkedin\.com/in/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.youtube\.com/channel/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.youtube\.com/c/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.youtube\.com/c/([A-Za-z0-9-_]+)$",
            "^(?:https?:)\/\/www\.twitch\.tv/([A-Za-z0-9-_]+)$"
        }
    End Function
    Private Function matchSocial(url As String) As String
        Dim patterns As List(Of String) = getPatterns()

        For Each pattern As String In patterns
            Dim rx As New Regex(pattern)
            Dim match As Match = rx.Match(url)
            If match.Success Then
                ' Returns the whole matched URL, not the captured handle, and the first matching
                ' pattern in list order wins.
                Return match.Value
            End If
        Next
    End Function
End Class
End Namespace
