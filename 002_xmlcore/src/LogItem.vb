''' <summary>
''' One line of a crawl or report log: the url it is about, its state, the message and when it
''' occured (as text, see IndexerUrlNew.LogEvent).
''' </summary>
Public Class LogItem
    Public Property url As String
    Public Property state As logItemState
    Public Property message As String
    Public Property occured As String
End Class

''' <summary>
''' A named tally in a processor's report summary, e.g. ("Okay", success, 12).
''' </summary>
Public Class LogSummaryItem

    Public Sub New(name As String, state As logItemState, count As Long)
        Me.name = name
        Me.state = state
        Me.count = count
    End Sub

    Public Property name As String
    Public Property state As logItemState
    Public Property count As Long
End Class
