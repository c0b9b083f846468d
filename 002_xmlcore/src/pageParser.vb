' Extracts SEO and link data from a fetched HTML page and writes it into the pageUrlResponse
' passed to ParseFullPage. ParseFullPage stores the page's HTML and URL in the class fields,
' parses the HTML once into _HtmlDocument, and then runs each extractor in turn. Every extractor
' reads those shared fields and adds attributes, flags, images or links to _pageUrlContent.
' Relative URLs are resolved against _Url through geturl, so _Url must be set before any extractor
' runs. javascriptCheck is public but is not called from ParseFullPage, so it needs ParseFullPage
' to have set _html first.
Imports xml.core.Url

Public Class pageParser
    ''' <summary>
    ''' Raw page markup; the regex extractors and javascriptCheck scan this text, tags included.
    ''' </summary>
    Dim _html As String
    Dim _Url As String
    Dim _pageUrlContent As pageUrlResponse = New pageUrlResponse
    ''' <summary>
    ''' Root node of the parsed page; stays Nothing if parsing throws, and ParseFullPage then skips
    ''' every extractor.
    ''' </summary>
    Dim _HtmlDocument As HtmlAgilityPack.HtmlNode

    Private Sub loadHtml(html As String)
        _html = html
        ' Cleared before parsing so that a failed parse cannot leave the previous page's tree in
        ' place.
        _HtmlDocument = Nothing

        Try
            Dim doc As New HtmlAgilityPack.HtmlDocument()
            doc.LoadHtml(_html)
            _HtmlDocument = doc.DocumentNode
        Catch ex As Exception

        End Try

    End Sub

    Private Sub GetCanonicalUrl()
        Dim url As String = ""
        ' When a page has several canonical links, the loop keeps overwriting url, so the last
        ' href wins; with none, geturl receives an empty string.
        Dim nodes As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes("//link[@rel='canonical']")
        If Not nodes Is Nothing Then
            For Each node As HtmlAgilityPack.HtmlNode In nodes
                url = ReadAttributeValue("href", node)
            Next
        End If
        Dim p As parsedUrl = geturl(_Url, url)
        _pageUrlContent.canonicalUrl = p.url
    End Sub
    Public Sub javascriptCheck()
        ' Lowercasing makes the phrase checks case-insensitive; _html is Nothing before
        ' ParseFullPage runs, so calling this first throws.
        Dim processHTML = _html.ToLower()

        ' Or evaluates all four Contains calls; any single match sets the flag, and no match
        ' leaves the existing value unchanged.
        If processHTML.Contains("requires javascript") Or processHTML.Contains("javascript required") Or processHTML.Contains("enable javascript") Or processHTML.Contains("javascript enabled") Then
            _pageUrlContent.requiresJavascript = True
        End If

    End Sub
    ''' <summary>
    ''' Returns an empty string rather than Nothing for a missing attribute, so callers can call
    ''' string methods on the result directly.
    ''' </summary>
    Private Function ReadAttributeValue(attributeName As String, node As HtmlAgilityPack.HtmlNode) As String

        Dim attr As HtmlAgilityPack.HtmlAttribute = node.Attributes(attributeName)

        If Not attr Is Nothing Then
            Return attr.Value
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Looks only at the first node in the collection; a null or empty collection returns False
    ''' with value set to an empty string.
    ''' </summary>
    Private Function ReadAttributeValue(nodes As HtmlAgilityPack.HtmlNodeCollection, attributeName As String, ByRef value As String) As Boolean
        value = ""
        If nodes Is Nothing Then Return False
        If nodes.Count > 0 Then

            Return ReadAttributeValue(nodes(0), attributeName, value)

        End If
        Return False

    End Function
    ''' <summary>
    ''' Reads the node's content attribute and returns True only when that attribute exists, even if
    ''' its value is empty.
    ''' </summary>
    Private Function ReadAttributeValue(node As HtmlAgilityPack.HtmlNode, attributeName As String, ByRef value As String) As Boolean
        value = ""
        If node Is Nothing Then
            Return False

        End If

        Dim nodeAttribute As HtmlAgilityPack.HtmlAttribute = node.Attributes("content")
        If nodeAttribute Is Nothing Then
            Return False

        End If

        value = nodeAttribute.Value

        Return True

    End Function
    ''' <summary>
    ''' The split limit of 2 keeps any later '=' in the URL, so "5; url=a.html?x=1" gives
    ''' "a.html?x=1", while "5" with no '=' gives an empty string.
    ''' </summary>
    Private Function parseRefresh(value As String) As String
        Dim items() As String = value.Split(New Char() {"="c}, 2)
        If items.GetUpperBound(0) = 1 Then
            Return items(1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Any exception in one step is swallowed and skips every later step, leaving pr partly filled.
    ''' The extractors contain no awaits, so they run synchronously in the order listed.
    ''' </summary>
    Public Async Function ParseFullPage(pr As pageUrlResponse) As Task
        Try

            _html = pr.pagecontent
            ' pr itself becomes the target, so results are written straight into the caller's
            ' object.
            _pageUrlContent = pr
            _Url = pr.Url
            loadHtml(_html)

            If Not _HtmlDocument Is Nothing Then

                Await extracthTags()
                Await ExtractMetaDataAsync()
                Await ExtractRobotsTag()
                GetCanonicalUrl()
                Await ExtractEmails()
                Await ExtractPhoneNumbers()

                Await ExtractMetaRefreshUrl()

                Await ExtractImages()
                Await ExtractUrls("a", "href")

                Await ExtractUrls("area", "href")
                Await ExtractUrls("frame", "src")
                Await ExtractUrls("iframe", "src")

            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Matches run against the raw HTML, so text inside attributes and scripts is matched too; each
    ''' match is added, duplicates included.
    ''' </summary>
    Private Async Function ExtractAttributeFromHtml(attributeName As String, regularExpression As String) As Task

        Dim R As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(regularExpression)
        Dim m = R.Matches(_html)

        For Each match In m
            _pageUrlContent.addAttribute(attributeName, match.ToString())
        Next match

    End Function
    Private Async Function ExtractEmails() As Task
        Await ExtractAttributeFromHtml("email", "[a-zA-Z0-9._%+-]{1,70}@([a-zA-Z0-9_%+-.]){2,100}")

    End Function
    Private Async Function ExtractPhoneNumbers() As Task
        ' Accepts an optional leading plus, then 9 to 16 runs of digits or brackets, each
        ' optionally followed by a space or dash.
        Await ExtractAttributeFromHtml("phone", "([\+]{0,1})([0-9()]+[ -]?){9,16}")

    End Function

    Private Async Function extracthTags() As Task
        Try
            Dim nodes As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes("//h1")
            If Not nodes Is Nothing Then
                For Each node In nodes
                    ' Every h1 is recorded, but only the first h2 below.
                    _pageUrlContent.addAttribute("h1", node.InnerText)
                Next
            End If
            nodes = _HtmlDocument.SelectNodes("//h2")
            If Not nodes Is Nothing Then
                _pageUrlContent.addAttribute("h2", nodes.First().InnerText)
            End If

        Catch ex As Exception

        End Try


    End Function
    Private Async Function ExtractMetaDataAsync() As Task

        Dim nTitle As HtmlAgilityPack.HtmlNode = _HtmlDocument.SelectSingleNode("//title")
        If Not nTitle Is Nothing Then
            ' The title goes straight into the attributes list instead of going through
            ' addAttribute like the other values.
            _pageUrlContent.attributes.Add(New attributeItem("title", nTitle.InnerText))
        End If
        Dim nodeCollection As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes("//meta")
        If Not nodeCollection Is Nothing Then
            For Each node As HtmlAgilityPack.HtmlNode In nodeCollection

                ' A non-blank name attribute takes precedence; property is only read when name is
                ' blank, so a meta tag with both is classified by name.
                Dim valueType As String = "name"
                Dim value As String = ReadAttributeValue("name", node)
                If String.IsNullOrWhiteSpace(value) Then
                    valueType = "property"
                    value = ReadAttributeValue("property", node)
                End If

                Dim result As String = ReadAttributeValue("content", node)
                ' Only the listed keys are kept, stored under their lowercased names. For example,
                ' property="og:title" content="Home" has a blank name, so it is stored as og:title
                ' with value "Home".
                Select Case valueType
                    Case "name"
                        Select Case value.ToLower
                            Case "description", "keywords", "author"
                                _pageUrlContent.addAttribute(value.ToLower(), result)
                            Case "twitter:title", "twitter:description", "twitter:image", "twitter:card", "twitter:image:alt"
                                _pageUrlContent.addAttribute(value.ToLower(), result)
                        End Select
                    Case "property"
                        Select Case value.ToLower
                            Case "og:title", "og:description", "og:image", "og:url", "og:site_name"

                                _pageUrlContent.addAttribute(value.ToLower(), result)

                        End Select
                End Select


            Next
        End If


    End Function
    Private Async Function ExtractRobotsTag() As Task

        Dim nodes As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes("//meta[@name='robots']")
        If Not nodes Is Nothing Then
            ' Each robots tag overwrites both flags, so the last non-empty one decides. Contains
            ' is case-sensitive, so "NOFOLLOW" does not set the flag.
            For Each node In nodes
                Dim v As String = ReadAttributeValue("content", node)
                If Not String.IsNullOrEmpty(v) Then
                    _pageUrlContent.NoFollow = v.Contains("nofollow")
                    _pageUrlContent.NoIndex = v.Contains("noindex")

                End If

            Next
        End If
    End Function

    Private Async Function ExtractMetaRefreshUrl() As Task

        ' translate lowercases just the letters of "refresh", which makes the http-equiv match
        ' case-insensitive.
        Dim nodes As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes("//meta[contains(translate(@http-equiv, 'REFSH', 'refsh'), 'refresh')]")
        Dim value As String = ""
        ' Only the first refresh tag is used; the page is marked as a redirect whenever it has a
        ' content attribute, even when parseRefresh finds no URL.
        If ReadAttributeValue(nodes, "content", value) Then
            Dim url As String = parseRefresh(value)
            _pageUrlContent.isRedirect = True
            Dim p As parsedUrl = geturl(_Url, url)
            _pageUrlContent.RedirectUrl = p.url

        End If

    End Function

    Private Async Function ExtractImages() As Task

        Dim nodeCollection As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes("//img")
        If Not nodeCollection Is Nothing Then

            ' Keys are lowercased URLs, so links differing only in case are stored once; TryAdd
            ' lets the parallel workers deduplicate without a lock.
            Dim unique As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

            ' Nodes are handled in parallel, so the order of images does not follow document
            ' order.
            Parallel.ForEach(nodeCollection, Sub(node)
                                                 Dim src As String = ReadAttributeValue("src", node)

                                                 Dim p As parsedUrl = geturl(_Url, src)


                                                 ' Sources that geturl does not mark valid are
                                                 ' dropped without a record.
                                                 If p.isValid Then


                                                     Dim link As New htmlimage
                                                     link.isInternal = p.isInThisSite
                                                     link.alt = ReadAttributeValue("alt", node)
                                                     link.Url = p.url
                                                     link.title = ReadAttributeValue("title", node)
                                                     If unique.TryAdd(link.Url.ToLower(), "") Then
                                                         _pageUrlContent.images.Add(link)
                                                     End If
                                                 End If
                                             End Sub)

        End If

    End Function


    Private Async Function ExtractUrls(tag As String, attribute As String) As Task

        Dim nodeCollection As HtmlAgilityPack.HtmlNodeCollection = _HtmlDocument.SelectNodes($"//{tag}")
        If Not nodeCollection Is Nothing Then

            Dim aT As enumLinkTag
            ' Any tag not listed leaves aT at the enum's default value; ParseFullPage only passes
            ' these four.
            Select Case tag
                Case "a"
                    aT = enumLinkTag.a
                Case "frame"
                    aT = enumLinkTag.frame
                Case "iframe"
                    aT = enumLinkTag.iFrame
                Case "area"
                    aT = enumLinkTag.area
            End Select

            Dim unique As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)

            Parallel.ForEach(nodeCollection, Sub(node)

                                                 Dim link As String = ReadAttributeValue(attribute, node)
                                                 ' rel defaults to an empty string, so ToLower is
                                                 ' never called on Nothing; the lowercasing makes the
                                                 ' nofollow check case-insensitive.
                                                 Dim rel As String = ReadAttributeValue("rel", node).ToLower
                                                 Dim p As parsedUrl = geturl(_Url, link)
                                                 If p.isValid Then


                                                     Dim lnk As New xml.core.Url.htmllink
                                                     lnk.isInternal = p.isInThisSite
                                                     lnk.noFollow = rel.Contains("nofollow")
                                                     ' Starts at 0, so it holds no fetch result at this
                                                     ' point.
                                                     lnk.responseCode = 0
                                                     lnk.tag = aT
                                                     lnk.title = ReadAttributeValue("title", node)
                                                     lnk.schema = p.scheme.ToLower
                                                     lnk.Url = p.url

                                                     ' Deduplicated per call only, so the same URL found
                                                     ' in both an a tag and an iframe is added once for
                                                     ' each tag.
                                                     If unique.TryAdd(lnk.Url.ToLower(), "") Then
                                                         _pageUrlContent.links.Add(lnk)
                                                     End If
                                                 End If
                                             End Sub)

        End If


    End Function

End Class
