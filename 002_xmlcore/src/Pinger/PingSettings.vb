' Settings for one ping run: the spider session, the site's name and URL, its sitemap and RSS ping
' addresses, and the chosen service IDs, which start as an empty list.
Imports System.Collections.Generic

Namespace Pinger
Public Class PingSettings
    Public Property SpiderSessionId As Long


    Public Property Guid As Guid = Nothing
    Public Property WebsiteName As String

    Public Property PingUrlSitemap As String
    Public Property PingUrlRss As String

    Public Property WebsiteUrl As String

    Public Property ServiceIds As New List(Of Integer)
End Class
End Namespace
