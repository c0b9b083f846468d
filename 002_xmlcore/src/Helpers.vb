Imports System.Collections.Generic
Imports System.Web
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Net.Security
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Public Class Helpers


#Region ".................Other....."

    ''' <param name="base">Base or Root URL</param>
    ''' <param name="url">URL to resolve</param>
    Public Shared Function isInSiteBase(base As String, url As String) As Boolean
        Dim _Base As Uri = New Uri(base)
        Dim _url As Uri
        If Uri.IsWellFormedUriString(url, UriKind.Absolute) = True Then
            _url = New Uri(url)
        Else
            _url = New Uri(_Base, url)
        End If


        Dim strBasePart As String = _Base.Scheme & _Base.Authority & _Base.Port

        Dim strResolvedPart As String = _Base.Scheme & _url.Authority & _url.Port


        Return strBasePart.ToLower = strResolvedPart.ToLower
    End Function

    ''' <summary>
    ''' Same check without the scheme, case-insensitive. Authority already carries a non-default
    ''' port, e.g. "example.com:8080".
    ''' </summary>
    Friend Shared Function isInSiteDomain(base As String, Url As String) As Boolean
        Dim _Base As Uri = New Uri(base)
        Dim _url As Uri
        If Uri.IsWellFormedUriString(Url, UriKind.Absolute) = True Then
            _url = New Uri(Url)
        Else
            _url = New Uri(_Base, Url)
        End If
        Dim strBasePart As String = _Base.Authority & _Base.Port
        Dim strResolvedPart As String = _url.Authority & _url.Port

        Return strBasePart.ToLower = strResolvedPart.ToLower
    End Function

    Public Shared Function isLikelyTextType(url As String) As Boolean
        ' "page.aspx?x=1" drops the query, splits "page.aspx" on dots, and tests extension "aspx".
        ' That is not listed, so it returns True, while "report.pdf" returns False.
        url = url.ToLower
        Dim ext As String() = url.Split("?")
        Dim files As String() = ext(0).Split(".")
        Dim i As Integer = files.GetUpperBound(0)
        ' With no dot at all, as in "/about", there is no extension and the url counts as text.
        If i = 0 Then
            Return True
        End If
        Dim extension = files(i)
        ' The list is searched as one string, not split, so a missing comma between entries still
        ' lets each entry match.
        Dim blockList As String = ".xls, .xlst,
                                        .ppt, .pptx, .doc, .docx, .odp, .ods,
                                         .odt, .rtf, .svg, .tex, .txt, .text,
                                        .xml, .rss, .json
                                        .jpg, .jpeg, .gif, .png, .svg, .bmp, .ico,
                                        .ppt, .pptx, 
                                        .mid, .midi, 
                                        .mp3, .mpa, .aif, .cda, .wma, .wav,
                                        .pdf,
                                        .zip, .rar, .7z, .deb, .pkg, .gz, .z,
                                        .iso, .bin
                                        .csv, .log, .dat, .mdb, .sav, .sql, .tar
                                        .bat, .js, .msi,
                                        .mp4, .mpg, .mov, .avi, .mpeg, .swf, .wmv
                                        "

        ' The pattern needs a dot, the escaped extension, then a word boundary. "js" matches
        ' ".js," but not ".json". A url ending in "." leaves an empty extension, so "\.\b" matches
        ' the first ".xls" and the url is treated as not text.
        If Regex.IsMatch(blockList, "\." & Regex.Escape(extension) & "\b") = False Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function geturl(base As String, url As String) As parsedUrl

        ' Any character outside this set, such as a space, quote or non-ASCII letter, returns a
        ' default parsedUrl without resolving. An empty url passes and resolves to base.
        Dim RXBadChars As Regex = New Regex("^[a-zA-Z0-9:/.\-#~?=%_&+,]*?$") 'to check for 
        If RXBadChars.IsMatch(url) = False Then
            Return New parsedUrl()
        End If

        Dim trailingSlash As Boolean = False
        If url.Length > 0 Then
            ' Taken from the raw url because the rebuilt AbsoluteUri may end in "/" where the
            ' input did not.
            If url.Last = "/" Then
                trailingSlash = True
            End If
        End If
        Try

            Dim _Base As Uri = New Uri(base)
            Dim _url As Uri
            If Uri.IsWellFormedUriString(url, UriKind.Absolute) = True Then
                _url = New Uri(url)
            Else
                _url = New Uri(_Base, url)
            End If


            Dim strBasePart As String = _Base.Authority.Replace("www.", "")

            Dim strResolvedPart As String = _url.Authority.Replace("www.", "")

            'we'll take the url rebuilt and strip off any #anchors
            Dim x As String = _url.AbsoluteUri
            Dim a() = x.Split("#")
            x = a(0)
            If trailingSlash = False Then
                x = x.TrimEnd("/")
            End If
            'we remove the https://www. part to remove back to back // in the url 
            Dim rxslashes As New Regex("[\/]+")
            x = rxslashes.Replace(x, "/")
            'then put it back in.
            x = x.Replace(":/", "://")

            Return New parsedUrl With {
                .url = x,
                .scheme = _url.Scheme,
                .isInThisSite = (strBasePart.ToLower = strResolvedPart.ToLower),
                .isValid = True
            }
        Catch ex As Exception
            ' Any exception, such as an unparsable base, yields an invalid result that keeps the
            ' raw url and an empty scheme.
            Return New parsedUrl With {
                .url = url,
                .scheme = "",
                .isInThisSite = False,
                .isValid = False
            }
        End Try


    End Function

    Public Shared Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Returns True only when the platform reported no policy errors.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Public Shared Sub TryRequest(url As String)
        ' These ServicePointManager settings are process-wide, so they affect every later request
        ' in the process, not just this one.
        ServicePointManager.Expect100Continue = False

        ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications

        ' Tls 1.2 is the standard for now.
        ' maybe you want to customize it for your needs.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or
                                               SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' Revocation list can be long or impossible, to make the
        ' search faster in these case, you can put False here.
        ServicePointManager.CheckCertificateRevocationList = False

        Dim client As New WebClient
        client.Headers("User-Agent") = "LinkCrawler - http://linkcrawler.example"
        Dim u As New Uri(url)
        Dim s As Stream
        Dim sr As StreamReader
        ' Nothing is read. The outcome is only whether opening the url throws.
        Try
            client.BaseAddress = url
            s = client.OpenRead(u)
        Catch ex As WebException
            ' A WebException carrying a response below 400 is ignored, so such urls count as
            ' reachable. One with no response, such as a DNS failure or timeout, is rethrown.
            If ex.Response IsNot Nothing Then
                If CType(ex.Response, HttpWebResponse).StatusCode >= 400 Then
                    ' Rethrown as a plain Exception carrying only the message, so callers cannot
                    ' tell WebException from others.
                    Throw New Exception(ex.Message)
                End If
            Else
                Throw New Exception(ex.Message)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If (Not sr Is Nothing) Then
                sr.Close()
            End If

            If (Not s Is Nothing) Then
                s.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' if the Url's have the same host returns a relative url for link otherwise keeps link the same leaving the sitemap to hande it.
    ''' </summary>
    ''' <param name="strurl"></param>
    ''' <param name="parentURl"></param>
    ''' <returns></returns>
    Friend Shared Function FormatUrl(strurl As String, parentURl As String) As String


        Dim _uri As Uri


        If isAbsoluteUrl(strurl) = True Then
            _uri = New Uri(strurl, UriKind.Absolute)
        Else
            _uri = New Uri(strurl, UriKind.Relative)
        End If

        Dim parentUri As New Uri(parentURl)

        Dim finalUri As New Uri(parentUri, _uri)
        ' Off-host links are returned exactly as given.
        If Not isOnPageHost(parentURl, finalUri.AbsoluteUri) Then Return strurl
        strurl = finalUri.PathAndQuery

        ' Collapses several leading slashes, so "//x" becomes "/x".
        If strurl.Substring(0, 1) = "/" Then
            strurl = "/" & strurl.Trim.TrimStart("/")
        End If

        Return strurl


    End Function

    Friend Shared Function isInthisSiteOLD(OriginalAbsoluteUrl As String, RedirectUrl As String) As Boolean

        ' A relative redirect is always treated as in the site. An absolute one is tested with an
        ' unanchored pattern built from the original host.
        If isAbsoluteUrl(RedirectUrl) = True Then
            Dim orgUrLu As New Uri(OriginalAbsoluteUrl)
            Dim strHost As String = orgUrLu.Host.Replace("www.", "")
            Dim rx As New Regex("http(s)?:\/\/(www\.)?" & strHost & "*")
            Return rx.IsMatch(RedirectUrl)
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' True when url (relative, or absolute) has the scheme, host and port of startUrl, so a
    ''' redirect from http to https or from example.com to www.example.com is a change of domain.
    ''' </summary>
    Friend Shared Function isDomain(startUrl As String, url As String) As Boolean
        Dim _Base As Uri = New Uri(startUrl)
        Dim _url As Uri = New Uri(_Base, url)
        Return String.Equals(_Base.GetLeftPart(UriPartial.Authority), _url.GetLeftPart(UriPartial.Authority), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True when url (relative, or absolute) is on the host of pageUrl, www ignored as geturl does.
    ''' </summary>
    Friend Shared Function isOnPageHost(pageUrl As String, url As String) As Boolean
        Dim _Base As Uri = New Uri(pageUrl)
        Dim _url As Uri = New Uri(_Base, url)
        ' Ports are still compared, so "example.com:8080" does not match "example.com".
        Return _Base.Authority.Replace("www.", "").ToLower = _url.Authority.Replace("www.", "").ToLower
    End Function

    ''' <summary>
    ''' A relative url is in the site; an absolute one must match the map's RootRegEx.
    ''' </summary>
    Public Shared Function isInthisSite(rootRegEx As String, url As String) As Boolean
        If isAbsoluteUrl(url) = False Then Return True
        ' The pattern is unanchored unless rootRegEx anchors itself, so it can match anywhere in
        ' the url.
        Return Regex.IsMatch(url, rootRegEx, RegexOptions.IgnoreCase)
    End Function

    Friend Shared Function isAbsoluteUrl(Url As String) As Boolean
        Url = Uri.EscapeUriString(Url)
        Return Uri.IsWellFormedUriString(Url, UriKind.Absolute)

    End Function
    Friend Shared Function isValidUrl(Url As String) As Boolean
        Url = Uri.EscapeUriString(Url)
        ' RelativeOrAbsolute accepts any well-formed relative path as well as absolute urls.
        If Uri.IsWellFormedUriString(Url, UriKind.RelativeOrAbsolute) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Shared Function isHttpOLD(Url As String) As Boolean

        ' A relative Url makes this constructor throw, so callers must pass absolute urls.
        Dim Base As Uri = New Uri(Url)

        If Base.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.CurrentCultureIgnoreCase) _
            Or Base.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.CurrentCultureIgnoreCase) Then
            Return True
        Else
            Return False
        End If


    End Function

    Friend Shared Function isRegExpExclude(Expressions() As String, virtualPath As String) As Boolean

        ' With no expressions nothing is excluded.
        If Expressions Is Nothing Then
            Return False
        End If


        For i As Integer = 0 To Expressions.GetUpperBound(0)
            Dim sUrlToExclude As String = Expressions(i).Trim
            ' Blank entries are skipped, and the first pattern that matches returns True.
            If sUrlToExclude.Length > 0 Then
                ' Each pattern is built on every call, and an invalid pattern throws
                ' ArgumentException. Multiline lets ^ and $ match at line breaks.
                Dim rx As New Regex(sUrlToExclude, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                If rx.IsMatch(virtualPath) = True Then Return True
            End If


        Next

        Return False
    End Function

#End Region

End Class
