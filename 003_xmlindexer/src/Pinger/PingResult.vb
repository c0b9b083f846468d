' Outcome of one ping: doPing fills in the service name, a code (200, the HTTP status, or 999), a
' message and the raw reply.
Imports xml.indexer.Services

Namespace Pinger
Public Class PingResult
    Public Property PingUrlId As Long
    Public Property JobStatus As SpiderJobStatus
    Public Property responseCode As Integer
    Public Property ServiceName As String
    Public Property responseMessage As String
    Public Property responseContent As String
End Class
End Namespace
