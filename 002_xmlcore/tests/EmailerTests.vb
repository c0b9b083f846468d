Imports System.Runtime.Caching
Imports Xunit
Imports xml.core.Emailer

Public Class EmailerTests

    <Fact>
    Public Sub SubjectForOneEmailLeavesTheCachedTemplate()
        Dim template As New EmailTemplate With {.TemplateId = 7, .Subject = "Template subject", .bodyHtml = "<p>-body-</p>", .bodyText = "-body-"}
        ' Seeding the "EmailTemplates" cache entry lets setTemplate and getTemplate find template
        ' 7 there.
        MemoryCache.Default.Set("EmailTemplates", New List(Of EmailTemplate) From {template}, DateTimeOffset.Now.AddMinutes(1))
        Call New EmailSender().setTemplate(7, "One email", "Hello")
        ' This passes only if the subject given to setTemplate did not overwrite the cached
        ' template's Subject.
        Assert.Equal("Template subject", xml.core.Email.TemplateController.getTemplate(7).Subject)
        ' The seed is removed so other tests do not read it.
        MemoryCache.Default.Remove("EmailTemplates")
    End Sub

End Class
