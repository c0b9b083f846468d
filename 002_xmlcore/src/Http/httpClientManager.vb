Imports System.Net.Http
Imports System.Threading

Namespace Http

    ''' <summary>
    ''' What one GET returned. pageSize is in KB; PageContent is "" unless the content was asked for
    ''' and is text.
    ''' </summary>
    Public Class PageResponse
        ''' <summary>
        ''' ResponseCode holds the numeric HTTP status, such as 301 or 404, cast straight from the
        ''' response.
        ''' </summary>
        Public Property ResponseCode As Integer
        Public Property ResponseDesc As String = ""
        Public Property RedirectUrl As String = ""
        Public Property Modified As String = ""
        Public Property PageContent As String = ""
        Public Property isText As Boolean
        Public Property pageSize As Long
        Public Property RequestTimeS As Integer
    End Class

    ''' <summary>
    ''' One HttpClient and handler are shared by every call, so all requests share one connection
    ''' pool, one user agent and one redirect policy.
    ''' </summary>
    Public Class httpClientManager

        ''' <summary>Pages are read up to 300K, uncompressed.</summary>
        Public Const MaxPageBytes As Integer = 300 * 1024

        Private Shared ReadOnly _client As HttpClient = CreateClient()

        ''' <summary>
        ''' Redirects are not followed, so getPageAsync sees each 3xx itself. GZip and Deflate
        ''' bodies are decompressed before being read, so MaxPageBytes counts decompressed bytes.
        ''' </summary>
        Private Shared Function CreateClient() As HttpClient
            Dim handler As New HttpClientHandler With {
                .AllowAutoRedirect = False,
                .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
            }
            ' The client timeout is switched off. Only the per-call CancellationTokenSource in
            ' getPageAsync bounds a request.
            Dim client As New HttpClient(handler) With {.Timeout = Timeout.InfiniteTimeSpan}
            client.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (compatible; sitemap spider)")
            Return client
        End Function

        ''' <summary>
        ''' A GET that reports a 3xx code with its Location as RedirectUrl instead of following it.
        ''' </summary>
        Public Shared Async Function getPageAsync(url As String, downloadContent As Boolean, timeoutSeconds As Integer) As Task(Of PageResponse)

            ' The elapsed time spans the headers and any body read. A timeout or network failure
            ' is not caught here, so it reaches the caller with no PageResponse returned.
            Dim started As Date = Date.Now
            Dim page As New PageResponse

            ' The same token is passed to GetAsync and to every ReadAsync, so timeoutSeconds
            ' limits the whole fetch, body included.
            Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(timeoutSeconds))
                ' ResponseHeadersRead returns as soon as headers arrive. The body is read only in
                ' the text branch below.
                Using response As HttpResponseMessage = Await _client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cts.Token)

                    page.ResponseCode = CInt(response.StatusCode)
                    page.ResponseDesc = response.ReasonPhrase

                    If response.Headers.Location IsNot Nothing Then
                        page.RedirectUrl = New Uri(New Uri(url), response.Headers.Location).AbsoluteUri
                    End If

                    If response.Content.Headers.LastModified.HasValue Then
                        page.Modified = response.Content.Headers.LastModified.Value.ToString()
                    End If

                    ' With no Content-Type the media type is "", so isText is False and no content
                    ' is read.
                    Dim mediaType As String = If(response.Content.Headers.ContentType?.MediaType, "").ToLower
                    page.isText = mediaType.StartsWith("text/") Or mediaType.Contains("html") Or mediaType.Contains("xml")

                    If downloadContent And page.isText Then
                        Using body As IO.Stream = Await response.Content.ReadAsStreamAsync()
                            ' The body is read into one fixed buffer. Bytes past MaxPageBytes are
                            ' left unread and dropped, so PageContent can end mid-page.
                            Dim buffer(MaxPageBytes - 1) As Byte
                            Dim total As Integer = 0
                            Do While total < MaxPageBytes
                                Dim read As Integer = Await body.ReadAsync(buffer, total, MaxPageBytes - total, cts.Token)
                                If read = 0 Then Exit Do
                                total += read
                            Loop
                            ' Integer division rounds down. 1500 bytes give 1, and a page cut at
                            ' the limit reports 300.
                            page.pageSize = total \ 1024
                            Dim charset As String = response.Content.Headers.ContentType?.CharSet
                            Dim enc As Text.Encoding = Text.Encoding.UTF8
                            If Not String.IsNullOrEmpty(charset) Then
                                Try
                                    ' A quoted charset such as "utf-8" in quotes is trimmed first.
                                    ' An unknown name throws ArgumentException, and UTF-8 is kept.
                                    enc = Text.Encoding.GetEncoding(charset.Trim(""""c))
                                Catch ex As ArgumentException
                                End Try
                            End If
                            page.PageContent = enc.GetString(buffer, 0, total)
                        End Using
                    ElseIf response.Content.Headers.ContentLength.HasValue Then
                        ' When the body is not read, the size comes from Content-Length. With no
                        ' such header pageSize stays 0.
                        page.pageSize = response.Content.Headers.ContentLength.Value \ 1024
                    End If

                End Using
            End Using

            ' CInt rounds to the nearest whole second, so 0.4 s is stored as 0.
            page.RequestTimeS = CInt((Date.Now - started).TotalSeconds)
            Return page

        End Function

    End Class

End Namespace
