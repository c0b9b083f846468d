''' <summary>
''' Carries a status, success flag, message and payload; msg and data default to empty strings.
''' </summary>
Public Class ServiceResponse
    Public status As Integer
    Public success As Boolean
    Public msg As String = ""
    Public data As Object = ""
End Class
