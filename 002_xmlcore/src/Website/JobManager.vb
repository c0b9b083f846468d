Imports System.Data.SqlClient
Namespace Website
Public Class JobManager
    ''' <summary>
    ''' Each JobManager creates its own data-access object.
    ''' </summary>
    Private DAL As New data.DalJobManager

    ''' <summary>
    ''' No Await inside, so the update runs synchronously and a completed task is returned. The
    ''' message is stored as an empty string.
    ''' </summary>
    Public Async Function SetJobStatus(SpiderSessionId As Long, Status As SpiderJobStatus) As Task(Of Boolean)
        Return DAL.xml_UpdateJobStatus(SpiderSessionId, Status, "")
    End Function

    Public Async Function SetJobStatus(SpiderSessionId As Long, Status As SpiderJobStatus, Message As String) As Task(Of Boolean)
        Return DAL.xml_UpdateJobStatus(SpiderSessionId, Status, Message)
    End Function

    ''' <summary>
    ''' KbDownloaded is accepted here and passed through to the data layer.
    ''' </summary>
    Public Async Function UpdateSessionStats(SpiderSessionId As Long, Urls As Long, Images As Long, Errors As Long, ProcessingTimeS As Long, KbDownloaded As Long) As Task(Of Boolean)
        Return DAL.xml_UpdateSessionStats(SpiderSessionId, Urls, Images, Errors, ProcessingTimeS, KbDownloaded)
    End Function
End Class
End Namespace
