'Website.GRID HELPERS
Public Class ReportHelpers

    Public Shared Function getLogLevel(status As Long) As logItemState
        ' Codes below 300 are success, including 0 or negatives, e.g. 200. 300 to 399 are warning,
        ' e.g. 301. 400 and above are error.
        Select Case status
            Case Is < 300
                Return logItemState.success
            Case Is < 400
                Return logItemState.warning
            Case Is >= 400
                Return logItemState.error
        End Select
    End Function
    Public Shared Function getCssItemErrWarnOnly(logItem As logItemState) As String
        ' Only warning and error get an icon. Every other state falls through, and the function
        ' returns Nothing.
        Select Case logItem
            Case logItemState.warning
                Return "bi-exclamation-triangle"
            Case logItemState.error
                Return "bi-exclamation-octagon"
        End Select
    End Function

    Public Shared Function getCssItemResponseCode(responseCode As Long) As String
        Select Case responseCode
            ' Order matters: 400 and above is tested first, then below 300, so only 300 to 399
            ' reach the triangle.
            Case Is >= 400
                Return "bi-exclamation-octagon"
            Case Is < 300
                Return "bi-check-circle"
            Case Else
                Return "bi-exclamation-triangle"
        End Select
    End Function

    Public Shared Function getCssItem(logItem As logItemState) As String

        ' A state not listed here falls through and returns Nothing.
        Select Case logItem
            Case logItemState.error
                Return "bi-exclamation-octagon"
            Case logItemState.information
                Return "bi-info-circle"
            Case logItemState.success
                Return "bi-check-circle"
            Case logItemState.recommended
                Return "bi-signpost-2"
            Case logItemState.warning
                Return "bi-exclamation-triangle"
        End Select
    End Function
    Public Shared Function getCssItem(item As Boolean) As String
        ' True gives a filled check icon, and False an empty circle.
        If item = True Then
            Return "bi-check-circle"
        Else
            Return "bi-circle"
        End If
    End Function
End Class
