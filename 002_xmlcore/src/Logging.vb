''' <summary>
''' Sends each log line to the Trace listeners through Trace.WriteLine.
''' </summary>
Public Class Logging

    Public Shared Sub LogEvent(LogItem As String)
        Trace.WriteLine(LogItem)
    End Sub

End Class
