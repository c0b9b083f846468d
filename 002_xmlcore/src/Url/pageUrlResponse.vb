' Holds the result of fetching one page: response details, links and images found, named
' attributes and separate logs and statuses for the spider, sitemap, SEO and link stages. Members
' marked JsonIgnore are left out when the object is serialized with Newtonsoft.Json. Attributes
' are a list that allows duplicate names, read back through three lookups that match names
' differently: getAttribute ignores case, getAttributeValues matches exactly, and
' getAttributeValue lowercases only the name it is given. isError reads responseCode from the base
' class BasicLink.
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Namespace Url
Public Class pageUrlResponse

    Inherits BasicLink
    Implements iUrl

    Public Enum HttpStatusCodeEnum
        OK = 200
    End Enum

    Public Property Url As String = "" Implements iUrl.Url
    Public Property pageId As Guid
    Public Property contentType As String = ""
    <JsonIgnore()> Public Property canonicalUrl As String = ""
    <JsonIgnore()> Public Property NoIndex As Boolean = False
    <JsonIgnore()> Public Property NoFollow As Boolean = False
    <JsonIgnore()> Public Property requiresJavascript As Boolean = False
    <JsonIgnore()> Public Property RedirectUrl As String = ""
    <JsonIgnore()> Public Property pageSize As Int64 = 0
    Public Property Type As UrlTypeId
    ''' <summary>
    ''' ConcurrentBag lets several threads add links or images at once, but it keeps no order.
    ''' </summary>
    Public Property links As New ConcurrentBag(Of htmllink)
    Public Property images As New ConcurrentBag(Of htmlimage)

    Private linkList As Dictionary(Of String, String)
    Private imageList As Dictionary(Of String, String)

    Public Property attributes As New List(Of attributeItem)

    Public Function getAttribute(name As String) As String
        If attributes Is Nothing Then Return ""

        ' Both sides are lowercased, so "Title" matches "title"; when names repeat, the first
        ' added value wins.
        Dim a = From r In attributes Where r.propertyName.ToLower = name.ToLower Select r

        If a.Count = 0 Then Return ""

        Return a.First.propertyValue

    End Function



    Public ReadOnly Property isError As Boolean
        Get
            ' Status codes of 400 and above, both client and server errors, count as errors; 3xx
            ' codes do not, and isRedirect is set on its own.
            If responseCode >= 400 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property
    Public Property isRedirect As Boolean = False
    <JsonIgnore()> Public Property userPageTitle As String
    <JsonIgnore()> Public Property userPageDescription As String
    <JsonIgnore()> Public Property userPageAuthor As String
    <JsonIgnore()> Public Property userDateModified As String

    Public Property DateModified As String

    <JsonIgnore()> Public Property pagecontent As String
    Public Property spiderLog As New List(Of LogItem)
    Public Property sitemaplog As New List(Of LogItem)
    Public Property seoLog As New List(Of LogItem)
    Public Property linkLog As New List(Of LogItem)

    Public Property sitemapStatus As logItemState
    Public Property seoStatus As logItemState
    Public Property linksStatus As Integer
    <JsonIgnore()> Public Property RequestTimeMS As Int64 = 0

    <JsonIgnore()> Public Property isHomepage As Boolean = False

    ''' <summary>
    ''' Each entry pairs a header name with all the values sent for it.
    ''' </summary>
    <JsonIgnore()> Public Property responseheaders As New List(Of KeyValuePair(Of String, IEnumerable(Of String)))

    Public Property sitemap As Boolean = False
    <JsonIgnore()> Public Property frequency As String = ""
    <JsonIgnore()> Public Property priority As String = ""


    Public ReadOnly Property isHtmlContent As Boolean
        Get
            If String.IsNullOrWhiteSpace(contentType) Then Return False
            ' Reading this property writes the lowercased value back into contentType.
            contentType = contentType.ToLower
            ' "Text/HTML; charset=utf-8" gives True, while "application/xhtml+xml" gives False
            ' because it does not start with "text".
            If contentType.StartsWith("text") = True And contentType.Contains("html") = True Then

                Return True
            Else

                Return False
            End If
        End Get
    End Property

    Public Sub addAttribute(name As String, value As String)
        attributes.Add(New attributeItem(name, value))
    End Sub

    Public Function getAttributeValues(attributeName As String) As List(Of String)

        ' The match is exact and case-sensitive and returns all values in the order added, or an
        ' empty list when there is none.
        Dim ls = attributes.Where(Function(x) x.propertyName = attributeName).ToList
        Dim values As New List(Of String)
        For Each item In ls
            values.Add(item.propertyValue)
        Next
        Return values
    End Function

    Public Function getAttributeValue(attributeName As String) As String
        attributeName = attributeName.ToLower
        ' Only the argument is lowercased, so a name stored as "Title" does not match here, but
        ' one stored as "title" does.
        Dim ls As List(Of attributeItem) = attributes.Where(Function(x) x.propertyName = attributeName).ToList
        If ls.Count > 0 Then Return ls(0).propertyValue
        Return ""
    End Function

    Sub New()

    End Sub


End Class
End Namespace
