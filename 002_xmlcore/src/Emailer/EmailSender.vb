' Builds one email from stored templates and sends it through SendGrid or SMTP. A setTemplate
' overload fills the working HTML and text bodies and the subject, optionally placing the template
' inside a master template's -body- marker. SetItemvalue then replaces further -name- markers in
' both bodies. Sender, recipient, reply-to and unsubscribe link are set separately before Send
' checks the required fields and dispatches on SendWith. Every setTemplate call rebuilds the
' bodies, so item values must be applied after the template is set.
Imports System.Dynamic
Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports System
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports SendGrid
Imports SendGrid.Helpers.Mail
Imports System.Net.Mime.MediaTypeNames

Namespace Emailer

    Public Class EmailSender

        Private _UnsubscribeLink As String
        Private _bodyHTML As String
        Private _bodyText As String

        Private _Subject As String
        Private _RecipientName As String
        Private _RecipientEmail As String

        Private _SenderName As String
        Private _SenderEmail As String

        Private _ReplyName As String
        Private _ReplyEmail As String
        ''' <summary>
        ''' Template id, copied in newEmail and sent to SendGrid as the messageId custom argument.
        ''' </summary>
        Private _MessageId As Int64 = 0

        Private _MasterTemplate As EmailTemplate
        Private _Template As EmailTemplate

        Property isHtml As Boolean = True
        Private dic As New Dictionary(Of String, String)

        Private Function doReplacement(ByVal Content As String, ByVal propertyName As String, ByVal propertyValue As String) As String
            ' The name reaches Regex unescaped and is read as a pattern; "$" in the value is doubled
            ' so it stays literal. Case is ignored, so "name" also replaces "-NAME-".
            Dim pattern As String = "-" & propertyName & "-"

            ' Example: propertyName "body" builds the pattern -body- and every match in Content is
            ' replaced. A Nothing propertyValue throws at the Replace call, and a Nothing Content
            ' makes Regex.Replace throw.
            Dim r As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
            Return r.Replace(Content, propertyValue.Replace("$", "$$"))
        End Function

        ''' <summary>
        ''' Resets both working bodies from the current template, dropping earlier SetItemvalue
        ''' replacements. With a master, the template's bodies take the place of the master's -body-
        ''' marker. The subject always comes from the template, and _Template must already be set.
        ''' </summary>
        Public Sub newEmail()
            If _MasterTemplate Is Nothing Then
                _bodyHTML = _Template.bodyHtml
                _bodyText = _Template.bodyText
            Else
                _bodyHTML = doReplacement(_MasterTemplate.bodyHtml, "body", _Template.bodyHtml)
                _bodyText = doReplacement(_MasterTemplate.bodyText, "body", _Template.bodyText)
            End If

            _Subject = _Template.Subject
            _MessageId = _Template.TemplateId
        End Sub

        ''' <summary>
        ''' Uses the template found by MasterTemplateId as a plain template with no master, so the
        ''' given body fills that template's own -body- marker. newEmail resets subject and bodies,
        ''' so the subject override and the body replacement must come after it.
        ''' </summary>
        Public Sub setTemplate(ByVal MasterTemplateId As Long, ByVal subject As String, ByVal body As String)
            Dim mTEMPLATE As EmailTemplate = Email.TemplateController.getTemplate(MasterTemplateId)
            _MasterTemplate = Nothing
            _Template = mTEMPLATE
            newEmail()
            _Subject = subject
            SetItemvalue("body", body)

        End Sub

        ''' <summary>
        ''' Looks up both templates; the second is placed inside the first's -body- marker.
        ''' </summary>
        Public Sub setTemplate(ByVal MasterTemplateId As Long, ByVal TemplateId As Long)
            Dim mTEMPLATE As EmailTemplate = Email.TemplateController.getTemplate(MasterTemplateId)
            Dim TEMPLATE As EmailTemplate = Email.TemplateController.getTemplate(TemplateId)
            _MasterTemplate = mTEMPLATE
            _Template = TEMPLATE
            newEmail()

        End Sub

        Public Sub setTemplate(ByVal MasterTemplate As EmailTemplate, ByVal Template As EmailTemplate)
            _MasterTemplate = MasterTemplate
            _Template = Template
            newEmail()
        End Sub

        Public Sub setReplyTo(ByVal Name As String, ByVal Email As String)
            _ReplyEmail = Email
            _ReplyName = Name

        End Sub
        Public Sub SetSenderDefault()
            _SenderEmail = "noreply@mailer.example"
            _SenderName = "XML Sitemap Generator"

        End Sub
        Public Sub SetSender(ByVal Name As String, ByVal Email As String)
            _SenderEmail = Email
            _SenderName = Name
        End Sub

        Public Sub SetUnsubscribeLink(url As String)
            _UnsubscribeLink = url
        End Sub


        Public Sub SetRecipient(ByVal Name As String, ByVal Email As String)
            _RecipientName = Name
            _RecipientEmail = Email
        End Sub

        ''' <summary>
        ''' Replaces the marker in both the text and HTML bodies. Call it after setTemplate, because
        ''' a later setTemplate rebuilds the bodies and discards the replacement.
        ''' </summary>
        Public Function SetItemvalue(ByVal PropertyName As String, ByVal PropertyValue As String) As Boolean
            _bodyText = doReplacement(_bodyText, PropertyName, PropertyValue)
            _bodyHTML = doReplacement(_bodyHTML, PropertyName, PropertyValue)

        End Function

        Public Sub Send(ByVal SendMethod As SendWith)

            ' Only the HTML body is required; an empty text body still sends.
            If String.IsNullOrWhiteSpace(_SenderEmail) Then
                Throw New Exception("Sender email was not set")
            End If

            If String.IsNullOrWhiteSpace(_RecipientEmail) Then
                Throw New Exception("Recipient email was not set")
            End If

            If String.IsNullOrWhiteSpace(_Subject) Then
                Throw New Exception("No subject was set")
            End If

            If String.IsNullOrWhiteSpace(_bodyHTML) Then
                Throw New Exception("No email template loaded")
            End If

            If String.IsNullOrWhiteSpace(_RecipientName) Then
                _RecipientName = _RecipientEmail
            End If

            If String.IsNullOrWhiteSpace(_SenderName) Then
                _SenderName = _SenderEmail
            End If

            ' Any other SendWith value falls through, and nothing is sent or raised.
            Select Case SendMethod
                Case SendWith.SendGrid
                    SendWithSendGrid()
                Case SendWith.SMTP
                    SendWithSMTP()
            End Select

        End Sub

        Private Shared Function RedirectionUrlValidationCallback(ByVal redirectionUrl As String) As Boolean
            ' The default for the validation callback is to reject the URL.
            Dim result As Boolean = False

            ' New Uri throws for a relative or malformed string, so such input raises instead of
            ' returning False. Scheme comes back in lower case, so HTTPS also passes the
            ' comparison.
            Dim redir As New Uri(redirectionUrl)

            ' Validate the contents of the redirection URL. In this simple validation
            ' callback, the redirection URL is considered valid if it is using HTTPS
            ' to encrypt the authentication credential. 
            If redir.Scheme = "https" Then
                result = True
            End If
            Return result
        End Function


        Private Sub SendWithSendGrid()

            ' The API key is read from the process environment on every send.
            Dim apiKey As String = System.Environment.GetEnvironmentVariable("_SendGridEmailKey")
            Dim Client As SendGridClient = New SendGridClient(apiKey)
            Dim from As EmailAddress = New EmailAddress(_SenderEmail, _SenderName)
            Dim toMail As EmailAddress = New EmailAddress(_RecipientEmail, _RecipientName)
            Dim subject = _Subject
            System.Diagnostics.Trace.TraceInformation("Sender email : " & _SenderEmail)
            System.Diagnostics.Trace.TraceInformation("Recipient email : " & _RecipientEmail)

            Dim Message As SendGridMessage = MailHelper.CreateSingleEmail(from, toMail, subject, _bodyText, _bodyHTML)
            If (Not String.IsNullOrWhiteSpace(_ReplyEmail)) Then
                Message.SetReplyTo(New EmailAddress(_ReplyEmail, _ReplyName))
            End If

            Dim CustomArgs As New Dictionary(Of String, String)()
            ' SendGrid echoes custom arguments in its event data, which lets delivery events be
            ' matched to the template id.
            CustomArgs.Add("messageId", _MessageId.ToString())
            Message.CustomArgs = CustomArgs
            ' The header is added even when no unsubscribe link was set; in that case it holds
            ' only the angle brackets.
            Message.AddHeader("List-Unsubscribe", "<" & _UnsubscribeLink & ">")
            ' .Result blocks until the request finishes. A failure during the call surfaces
            ' wrapped in an AggregateException, and a completed call with a non-success status
            ' becomes an exception below.
            Dim response As Response = Client.SendEmailAsync(Message).Result
            If Not response.IsSuccessStatusCode Then
                Throw New Exception("SendGrid send failed: " & response.StatusCode.ToString)
            End If

        End Sub

        Private Sub SendWithSMTP()
            Dim from As MailAddress = New MailAddress(_SenderEmail, _SenderName)
            Dim toMail As MailAddress = New MailAddress(_RecipientEmail, _RecipientName)
            Dim Message As MailMessage = New MailMessage() With {
                .From = from
            }
            Message.To.Add(toMail)
            If (Not String.IsNullOrWhiteSpace(_ReplyEmail)) Then
                Dim ReplyTo As MailAddress = New MailAddress(_ReplyEmail, _ReplyName)
                Message.ReplyToList.Add(ReplyTo)
            End If

            Message.IsBodyHtml = isHtml
            Message.Subject = _Subject
            Message.BodyEncoding = System.Text.Encoding.GetEncoding("utf-8")

            ' Build the alternate body with html and text
            Dim htmlView As AlternateView = AlternateView.CreateAlternateViewFromString(_bodyHTML, Nothing, "text/html")
            Dim textView As AlternateView = AlternateView.CreateAlternateViewFromString(_bodyText, Nothing, "text/plain")
            ' Text is added before HTML because multipart/alternative puts the preferred version
            ' last, so clients able to show HTML pick it.
            Message.AlternateViews.Add(textView)
            Message.AlternateViews.Add(htmlView)
            ' Port 587 with EnableSsl makes SmtpClient upgrade the connection with STARTTLS before
            ' sending the credentials.
            Dim smtpClient As SmtpClient = New SmtpClient() With {
                .Host = "smtp.office365.com",
                .Port = 587,
                .EnableSsl = True,
                .Credentials = New NetworkCredential("hello@mailer.example", "SMTP_PASSWORD_PLACEHOLDER")
            }
            ' Finally disposes the client and the message whether or not the send throws;
            ' disposing the message also releases its alternate views.
            Try
                smtpClient.Send(Message)
            Finally
                smtpClient.Dispose()
                Message.Dispose()
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Template record returned by TemplateController.getTemplate. newEmail copies its Subject,
    ''' both bodies and TemplateId, and the bodies may hold -name- markers for SetItemvalue.
    ''' </summary>
    Public Class EmailTemplate
        Property TemplateId As Int64
        Property Name As String
        Property Subject As String
        Property bodyText As String
        Property bodyHtml As String
        Property Query As String
    End Class


    Public Class EmailAddressForSending
        Property EmailId As Int64
        Property Email As String
        Property TempKey As String

    End Class

End Namespace
