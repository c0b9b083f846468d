' Serves email templates from the process-wide memory cache. On a miss it loads the whole template
' table through DAL and keeps it for an hour, and single lookups filter that cached list by id.
Imports System.Runtime.Caching
Imports System.Collections.Generic
Imports xml.core.Email.Data
Imports System.Xml
Imports System.Xml.XPath

Imports HtmlAgilityPack
Imports xml.core.Emailer

Namespace Email
Public Class TemplateController

    Private Shared Function getTemplates() As List(Of EmailTemplate)
        Dim dal As New xml.core.Email.Data.DAL
        Dim cache As ObjectCache = MemoryCache.Default
        Const cacheKey As String = "EmailTemplates"
        If cache.Contains(cacheKey) Then
            Return CType(cache.Get(cacheKey), List(Of EmailTemplate))
        Else
            Dim templates As List(Of EmailTemplate) = dal.getEmailTemplates
            Dim policy As New CacheItemPolicy
            ' The expiry is absolute, so the list is reloaded at most once an hour however often
            ' it is read, and table edits appear only after it lapses.
            policy.AbsoluteExpiration = DateTime.Now.AddHours(1)
            cache.Add(cacheKey, templates, policy)
            Return templates
        End If
    End Function
    Public Shared Function getTemplate(ByVal TemplateID As Long) As EmailTemplate
        ' SingleOrDefault returns Nothing when no template has the id and throws if two share it.
        Return (From template In getTemplates() Where template.TemplateId = TemplateID Select template).SingleOrDefault
    End Function
End Class
End Namespace
