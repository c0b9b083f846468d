Imports System
Public Class PageRenderer


  Public Shared Function tryGetCookies(ByVal url As String) As Boolean

  End Function


End Class
