' Plain data holders: PingUrl describes a ping service endpoint, and PingResult records one
' response from it. The two are linked by PingUrlId.
Namespace Pinger
Public Class PingUrl


    Public Property PingId As Long
    
    Public Property PingUrlId As Long
    Public Property ServiceName As String

    
    Public Property Homepage As String
    Public Property PingUrl As String
    
    Public Property Method As Long
    
    Public Property Type As EnumPingType
End Class

Public Class PingResult
    
    Public Property PingUrlId As Long
    
    Public Property responseCode As Integer
    Public Property ServiceName As String
    Public Property responseMessage As String
    Public Property responseContent As String


End Class
End Namespace
