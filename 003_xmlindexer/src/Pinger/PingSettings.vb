' Per-site input to doPing: the website name and URL, the sitemap URL and the RSS URL that are
' substituted into each service request.
Namespace Pinger
Public Class PingSettings
    Public Property SpiderSessionId As Long
    Public Property Guid As New Guid
    Public Property WebsiteName As String
    Public Property PingUrlSitemap As String
    Public Property PingUrlRss As String
    Public Property WebsiteUrl As String
    Public Property ServiceIds As New List(Of Integer)
End Class
End Namespace
