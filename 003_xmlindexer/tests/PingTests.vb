Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports System.Xml.Linq
Imports Xunit
Imports xml.indexer.Pinger

Public Class PingTests

    ''' <summary>Answers one request on 127.0.0.1; seen gives back "METHOD rawurl", the content type and the body.</summary>
    Private Shared Function ServeOnce(status As Integer, reply As String, ByRef root As String, ByRef seen As Task(Of String())) As HttpListener
        ' Binding to port 0 and stopping again yields a free port number for the HttpListener
        ' prefix.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        root = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim l As New HttpListener
        l.Prefixes.Add(root)
        l.Start()
        ' The task serves exactly one request. It reads the request body before writing the reply,
        ' and sets the content length before writing the bytes.
        seen = Task.Run(Function()
                            Dim ctx = l.GetContext()
                            Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                            Dim b = Encoding.UTF8.GetBytes(reply)
                            ctx.Response.StatusCode = status
                            ctx.Response.ContentLength64 = b.Length
                            ctx.Response.OutputStream.Write(b, 0, b.Length)
                            ctx.Response.Close()
                            Return {ctx.Request.HttpMethod & " " & ctx.Request.RawUrl, ctx.Request.ContentType, body}
                        End Function)
        Return l
    End Function

    ''' <summary>
    ''' Builds an XML-RPC methodResponse whose struct holds flerror as a boolean and the message.
    ''' </summary>
    Private Shared Function Reply(flerror As Integer, message As String) As String
        Return "<methodResponse><params><param><value><struct>" &
            "<member><name>flerror</name><value><boolean>" & flerror & "</boolean></value></member>" &
            "<member><name>message</name><value>" & message & "</value></member></struct></value></param></params></methodResponse>"
    End Function

    ''' <summary>
    ''' The name and sitemap URL contain '&amp;', '?' and '=', so the tests can check that values
    ''' are escaped when placed into requests.
    ''' </summary>
    Private Shared ReadOnly Site As New PingSettings With {.WebsiteName = "Ann & Co", .WebsiteUrl = "http://site.test/", .PingUrlRss = "http://site.test/rss.xml", .PingUrlSitemap = "http://site.test/sitemap.xml?a=1&b=2"}

    <Fact>
    Public Sub SitemapPing()
        Dim root As String = Nothing, seen As Task(Of String()) = Nothing
        Using ServeOnce(200, "thanks", root, seen)
            ' The <url> placeholder is replaced with the URL-encoded sitemap address, and the
            ' expected escapes are lower-case, as in %3a. The result carries the status, "OK" and
            ' the raw body.
            Dim r = PingController.doPing(Site, New PingUrl With {.ServiceName = "S", .Type = EnumPingType.Sitemap, .ca = root & "ping?sitemap=<url>"})
            Assert.Equal("GET /ping?sitemap=http%3a%2f%2fsite.test%2fsitemap.xml%3fa%3d1%26b%3d2", seen.Result(0))
            Assert.Equal({"S", "200", "OK", "thanks"}, {r.ServiceName, r.responseCode.ToString(), r.responseMessage, r.responseContent})
        End Using
    End Sub

    <Theory>
    <InlineData(0, 200, "Thanks for the ping")>
    <InlineData(1, 999, "Bad ping")>
    Public Sub XmlRpcPingPostsExtendedPing(flerror As Integer, code As Integer, message As String)
        Dim root As String = Nothing, seen As Task(Of String()) = Nothing
        Using ServeOnce(200, Reply(flerror, message), root, seen)
            Dim r = PingController.doPing(Site, New PingUrl With {.Type = EnumPingType.Rss, .Method = 1, .ca = root & "RPC2"})
            Assert.Equal({"POST /RPC2", "text/xml"}, {seen.Result(0), seen.Result(1)})
            Dim call1 = XDocument.Parse(seen.Result(2)).Root
            Assert.Equal("weblogUpdates.extendedPing", call1.Element("methodName").Value)
            Assert.Equal({"Ann & Co", "http://site.test/", "", "http://site.test/rss.xml"}, call1.Descendants("value").Select(Function(v) v.Value).ToArray())
            Assert.Equal({code.ToString(), message}, {r.responseCode.ToString(), r.responseMessage})
        End Using
    End Sub

    <Fact>
    Public Sub OtherMethodFillsTemplateIntoGet()
        Dim root As String = Nothing, seen As Task(Of String()) = Nothing
        Using ServeOnce(200, Reply(0, "ok"), root, seen)
            ' With Method 2, each placeholder is filled with its encoded value: the space becomes
            ' '+' and '&' becomes %26. The reply is still read as an XML-RPC response, giving
            ' "ok".
            Dim r = PingController.doPing(Site, New PingUrl With {.Type = EnumPingType.Rss, .Method = 2, .ca = root & "p?name=<name>&url=<url>&rss=<rss>"})
            Assert.Equal("GET /p?name=Ann+%26+Co&url=http%3a%2f%2fsite.test%2f&rss=http%3a%2f%2fsite.test%2frss.xml", seen.Result(0))
            Assert.Equal({"200", "ok"}, {r.responseCode.ToString(), r.responseMessage})
        End Using
    End Sub

    <Fact>
    Public Sub ErrorStatusAndRefusedConnectionGive999()
        Dim root As String = Nothing, seen As Task(Of String()) = Nothing
        Dim ping As New PingUrl With {.Type = EnumPingType.Sitemap}
        Using ServeOnce(500, "down", root, seen)
            ping.ca = root & "?u=<url>"
            Assert.Equal(999, PingController.doPing(Site, ping).responseCode)
            seen.Wait()
        End Using
        Dim refused = PingController.doPing(Site, ping)
        Assert.Equal(999, refused.responseCode)
        Assert.False(String.IsNullOrEmpty(refused.responseMessage))
    End Sub

End Class
