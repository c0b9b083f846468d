' Plain data carriers for job processing. JobData keeps its payload as JSON text in Data, and
' getData deserializes that text into whatever type the caller asks for.
Namespace Services
Public Class SessionDetail
    Public Property SessionGuid As Guid
    Public Property SpiderSessionId As Int64
End Class


Public Class JobData
    Public Property JobID As Int64
    Public Property SessionId As Guid
    Public Property JobType As JobType
    Public Property Data As String

    ''' <summary>
    ''' The caller picks T, so it must match the JSON shape stored in Data.
    ''' </summary>
    Function getData(Of T)() As T
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(Data)
    End Function

    Public Property websiteId As Int64
    Public Property EmailId As Int64
    Public Property Ip As String
End Class
End Namespace
