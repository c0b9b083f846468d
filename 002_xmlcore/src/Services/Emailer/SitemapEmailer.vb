' Sends sitemap-related emails to subscribers. SendEmailReady loads the subscription through the
' data layer and passes its key and address to SendEmail. SendEmail picks a template reference
' from the email type, fills in the job, emailguid and url items, and sends the message through
' SendGrid.
Imports xml.core.Email.Data
Imports xml.core.Emailer


Namespace Services.Emailer
Public Class SitemapEmailer
    Dim dataLayer As New DAL

    Private Function SendEmail(Jobguid As Guid, Emailguid As Guid, Emailaddress As String, url As String, emailType As EnumEmailType) As Boolean
        ' Any email type not listed below keeps reference 0.
        Dim templateReferenceId As Int64 = 0
        Select Case emailType
            Case EnumEmailType.SitemapReadyFree
                templateReferenceId = 18
            Case EnumEmailType.ReminderDownload
                templateReferenceId = 10
            Case EnumEmailType.ReminderRating
                templateReferenceId = 17
        End Select

        ' With an empty address nothing is sent and the function ends without Return, so it gives
        ' False.
        If Not String.IsNullOrEmpty(Emailaddress) Then
            Dim emailer As New EmailSender
            emailer.setTemplate(19, templateReferenceId)
            emailer.SetSenderDefault()
            emailer.SetRecipient(Emailaddress, Emailaddress)
            emailer.SetItemvalue("job", Jobguid.ToString)
            emailer.SetItemvalue("emailguid", Emailguid.ToString)
            emailer.SetItemvalue("url", url)

            emailer.Send(SendWith.SendGrid) 'api
            Return True

        End If

    End Function

    Function SendEmailReady(Jobguid As Guid, EmailId As Int64, url As String) As Boolean
        Dim emailDetails As EmailSubscription = dataLayer.news_getEmail(EmailId)
        ' The subscriber's tempKey goes out as the "emailguid" item in the message.
        Return SendEmail(Jobguid, emailDetails.tempKey, emailDetails.Email, url, EnumEmailType.SitemapReadyFree)
    End Function

End Class
End Namespace
