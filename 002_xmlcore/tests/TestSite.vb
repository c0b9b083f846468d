Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' A small web site that a test serves on 127.0.0.1: each path answers with the status, content
''' type, body and headers that the test sets. Unknown paths answer 404.
''' </summary>
Public Class TestSite
    Implements IDisposable

    ''' <summary>
    ''' Serve reads a page's fields on each request, so a test can change the returned Page after
    ''' Add and later requests see the change.
    ''' </summary>
    Public Class Page
        Public Status As Integer = 200
        Public ContentType As String = "text/html"
        Public Body As Byte() = New Byte() {}
        Public Headers As New Dictionary(Of String, String)
    End Class

    Private ReadOnly _listener As New HttpListener
    ''' <summary>
    ''' Keys are matched against the request's PathAndQuery, so a query string is part of the key,
    ''' and case is ignored in both path and query.
    ''' </summary>
    Private ReadOnly _pages As New Dictionary(Of String, Page)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Every requested path is recorded in arrival order, including ones that get a 404; entries
    ''' are added under the _pages lock.
    ''' </summary>
    Public ReadOnly Property Requests As New List(Of String)
    Public ReadOnly Property Root As String

    Public Sub New()
        ' Binding port 0 lets the system pick a free loopback port; the probe is stopped straight
        ' away so HttpListener can take that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Root = "http://127.0.0.1:" & port & "/"
        _listener.Prefixes.Add(Root)
        _listener.Start()
        ' The background thread does not keep the test process alive once the tests end.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Function Add(path As String, html As String, Optional status As Integer = 200, Optional contentType As String = "text/html") As Page
        Return Add(path, Encoding.UTF8.GetBytes(html), status, contentType)
    End Function

    ''' <summary>
    ''' Adding a path that already exists replaces its page.
    ''' </summary>
    Public Function Add(path As String, body As Byte(), status As Integer, contentType As String) As Page
        Dim p As New Page With {.Status = status, .ContentType = contentType, .Body = body}
        SyncLock _pages
            _pages(path) = p
        End SyncLock
        Return p
    End Function

    Public Function Redirect(path As String, location As String, Optional status As Integer = 301) As Page
        ' A redirect has an empty body and a Location header; the default status is 301.
        Dim p As Page = Add(path, "", status)
        p.Headers("Location") = location
        Return p
    End Function

    Public Sub Remove(path As String)
        SyncLock _pages
            _pages.Remove(path)
        End SyncLock
    End Sub

    Private Sub Serve()
        Do While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ' GetContext throws once Dispose has closed the listener, which ends the thread.
                ctx = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim path As String = ctx.Request.Url.PathAndQuery
            Dim p As Page = Nothing
            SyncLock _pages
                Requests.Add(path)
                ' Unknown paths get a 404 with the text "not found" and the Page default content
                ' type.
                If Not _pages.TryGetValue(path, p) Then p = New Page With {.Status = 404, .Body = Encoding.UTF8.GetBytes("not found")}
            End SyncLock
            ' Errors while writing the response, such as a client that has already gone, are
            ' swallowed so the loop keeps serving.
            Try
                ctx.Response.StatusCode = p.Status
                ctx.Response.ContentType = p.ContentType
                For Each h In p.Headers
                    ctx.Response.Headers(h.Key) = h.Value
                Next
                ' The length is set before the body is written, so the client knows where the
                ' response ends.
                ctx.Response.ContentLength64 = p.Body.Length
                ctx.Response.OutputStream.Write(p.Body, 0, p.Body.Length)
                ctx.Response.Close()
            Catch ex As Exception
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing stops listening and unblocks the pending GetContext in Serve.
        _listener.Close()
    End Sub

End Class
