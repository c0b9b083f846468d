' One ping service from the remote JSON list. doPing uses ca as the URL template, along with
' Method and Type.
Namespace Pinger
Public Class PingUrl
    Public Property PingId As Long
    Public Property PingUrlId As Long
    Public Property ServiceName As String
    Public Property Homepage As String
    Public Property ca As String
    Public Property Method As Long
    Public Property Type As EnumPingType
End Class
End Namespace
