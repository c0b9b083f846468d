''' <summary>
''' Holds a URL with its scheme and two flags, both starting False.
''' </summary>
Public Class parsedUrl

    Public Property url As String = ""
    Public Property isInThisSite As Boolean = False
    Public Property isValid As Boolean
    Public Property scheme As String = ""

End Class
