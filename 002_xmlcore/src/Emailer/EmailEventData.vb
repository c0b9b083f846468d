' Data types for email delivery events and newsletter subscriptions. SendGridEvent holds the
' fields of one delivery event, and getDetails turns its public properties into readable text
' using reflection. EmailSubscription is a plain record of one subscriber and its opt-in state.
Imports System.Text
Imports System.Reflection

Namespace Emailer
Public Class SendGridEvent
    Public Property messageId As String
    Public Property email As String
    Public Property timestamp As Long
    ''' <summary>
    ''' The brackets let the keyword Event be used as a property name.
    ''' </summary>
    Public Property [event] As String
    Public Property category As String
    Public Property sg_event_id As String
    Public Property sg_message_id As String
    Public Property response As String
    Public Property attempt As String
    Public Property useragent As String
    Public Property ip As String
    Public Property url As String
    Public Property reason As String
    Public Property status As String
    ''' <summary>
    ''' This is a field, not a property, so getDetails leaves it out of its output.
    ''' </summary>
    Public received As DateTime
    Public Property source As String
    Public Property asm_group_id As Long?

    Function getDetails() As String
        Dim sb As New StringBuilder
        For Each p As PropertyInfo In Me.GetType.GetProperties()
            ' Each line is the name, a tab, then the value; a Nothing value such as an empty
            ' asm_group_id gives "asm_group_id" followed by a tab and nothing else.
            sb.AppendLine(p.Name & vbTab & p.GetValue(Me)?.ToString)
        Next

        Return sb.ToString
    End Function

End Class

Public Class EmailSubscription
    Public Property EmailId As Int64
    Public Property tempKey As Guid
    Public Property getDataKey As String
    Public Property Email As String
    Public Property OptInStatus As enumNewsletterStatus
    Public Property OptInLastReminder As Date
    Public Property DateAdded As Date
    Public Property DateUpdated As Date
End Class

End Namespace
