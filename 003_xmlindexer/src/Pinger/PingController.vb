' Notifies external ping services that a site has changed. getPingServicesRemote fetches the
' service list as JSON. doPing then sends one request per PingUrl: a sitemap GET, a weblog GET
' with its placeholders filled in, or an XML-RPC POST whose body comes from AddXmlToRequest and
' WriteParam. Errors raised while building or sending a request are stored in a PingResult with
' code 999. Replies from RSS-type services are parsed by ReadXml for their flerror and message
' fields.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Web

Namespace Pinger
Public Class PingController
    Public Function getPingServicesRemote() As List(Of PingUrl)
        Dim json As String
        Using wc As New WebClient()
            ' There is no Try here, so network or HTTP errors reach the caller. The JSON must be
            ' an array of objects whose fields match PingUrl's property names.
            json = wc.DownloadString("https://sitemappinger.example/free/getPingServices.aspx")
        End Using

        Return JsonConvert.DeserializeObject(Of List(Of PingUrl))(json)
    End Function

    ''' <summary>
    ''' ps supplies the site's name and URLs, and ping supplies the URL template in ca plus Method
    ''' and Type. The result is filled in whether the ping succeeds or not.
    ''' </summary>
    Public Shared Function doPing(ByVal ps As xml.indexer.Pinger.PingSettings, ByVal ping As PingUrl) As PingResult
        Dim response As HttpWebResponse = Nothing
        ' Set up the objects and variables
        Dim result As New PingResult
        result.ServiceName = ping.ServiceName
        Try
            'get the url
            System.Net.ServicePointManager.Expect100Continue = 0
            Dim wrq As HttpWebRequest
            ' bepaal welke url

            If ping.Type = xml.indexer.Pinger.EnumPingType.Sitemap Then
                ' The sitemap URL is URL-encoded into the <url> placeholder, as are the weblog GET
                ' placeholders below.
                wrq = WebRequest.Create(ping.ca.Replace("<url>", HttpUtility.UrlEncode(ps.PingUrlSitemap)))
            Else
                Dim WeblogUrl As String = ping.ca
                ' Method 1 selects an XML-RPC POST to the template URL as it stands. Every other
                ' Method value is treated as a GET with placeholders.
                If ping.Method = 1 Then
                    wrq = WebRequest.Create(WeblogUrl)
                    wrq.Method = "POST"
                    wrq.Timeout = 4000
                    wrq.ContentType = "text/xml"
                    ' Timeout and ContentType are set before this call, because AddXmlToRequest
                    ' opens the request stream, and the request headers are fixed once it is
                    ' opened.
                    AddXmlToRequest(True, wrq, ps.WebsiteName, ps.WebsiteUrl, ps.PingUrlRss)
                Else
                    ' Each placeholder is URL-encoded before it is substituted. A template without
                    ' a given placeholder is left unchanged for that value.
                    WeblogUrl = WeblogUrl.Replace("<name>", HttpUtility.UrlEncode(ps.WebsiteName))
                    WeblogUrl = WeblogUrl.Replace("<url>", HttpUtility.UrlEncode(ps.WebsiteUrl))
                    WeblogUrl = WeblogUrl.Replace("<rss>", HttpUtility.UrlEncode(ps.PingUrlRss))
                    wrq = WebRequest.Create(WeblogUrl)
                    wrq.Method = "GET"
                End If
            End If

            wrq.UserAgent = "SitemapPinger - http://sitemappinger.example"
            ' HttpWebRequest throws a WebException for error statuses such as 404 or 500, so those
            ' end up in the Catch with code 999. The non-OK branch below only sees other non-error
            ' statuses.
            response = wrq.GetResponse
            If Not response Is Nothing Then
                If response.StatusCode = HttpStatusCode.OK Then
                    ' lees antwoord
                    Using sr As StreamReader = New StreamReader(response.GetResponseStream(), Encoding.[Default])
                        result.responseContent = sr.ReadToEnd()
                    End Using
                    'bepaal de verwerking op basis van the response.
                    If ping.Type = xml.indexer.Pinger.EnumPingType.Rss Then
                        Dim Msg As String = ""
                        Dim flError As Boolean = False
                        ' A body that is not well-formed XML makes LoadXml throw, which also leads
                        ' to code 999 with the parser's message.
                        ReadXml(result.responseContent, Msg, flError)
                        If flError Then
                            ' 999 is this class's own failure code, not an HTTP status, so callers
                            ' can tell a service-reported error from a transport success.
                            result.responseCode = 999
                            result.responseMessage = Msg
                        Else
                            result.responseCode = 200
                            result.responseMessage = Msg
                        End If
                    Else
                        ' Sitemap and non-RSS services count as successful on HTTP 200 alone, and
                        ' their body is kept but not inspected.
                        result.responseCode = 200
                        result.responseMessage = "OK"
                    End If
                    ' construct response message
                Else
                    result.responseCode = response.StatusCode
                    result.responseMessage = response.StatusDescription
                End If
            End If
        Catch ex As Exception
            result.responseCode = 999
                result.responseMessage = ex.Message
        Finally
            ' The response is released on every path, including after an exception, so the
            ' connection goes back to the pool.
            If Not response Is Nothing Then
                response.Close()
                response.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the struct members of an XML-RPC methodResponse, matching names without regard to
    ''' case. Msg and flError keep whatever the caller passed in when a member is absent.
    ''' </summary>
    Private Shared Sub ReadXml(ByVal xml As String, ByRef Msg As String, ByRef flError As Boolean)
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Dim nodes As XmlNodeList = doc.SelectNodes("methodResponse/params/param/value/struct/member")
        For Each nd As XmlNode In nodes
            Dim nname As XmlNode = nd.SelectSingleNode("name")
            Select Case LCase(nname.InnerText)
                Case "flerror"
                    nname = nd.SelectSingleNode("value/boolean")
                    ' VB's String-to-Boolean conversion accepts numeric text, so the XML-RPC
                    ' boolean "1" becomes True and "0" becomes False.
                    flError = nname.InnerText
                Case "message"
                    ' InnerText of the whole value element is used, so a reply of value/string
                    ' "Thanks" gives "Thanks" whether or not the string wrapper is present.
                    nname = nd.SelectSingleNode("value")
                    Msg = nname.InnerText
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Writes a weblogUpdates methodCall straight into the request stream. CloseOutput closes that
    ''' stream when the writer is disposed, which completes the POST body before GetResponse is
    ''' called.
    ''' </summary>
    Private Shared Function AddXmlToRequest(ByVal Extended As Boolean, ByVal req As HttpWebRequest, ByVal Name As String, ByVal WebsiteUrl As String, ByVal RssUrl As String) As String
        Dim sw As New StringWriter()
        Dim writerSettings As New XmlWriterSettings()
        writerSettings.Encoding = Encoding.UTF8
        writerSettings.Indent = True
        writerSettings.CloseOutput = True

        Using myXmlWriter As XmlWriter = XmlWriter.Create(req.GetRequestStream(), writerSettings)
            myXmlWriter.WriteStartDocument()
            myXmlWriter.WriteStartElement("methodCall")
            If Extended Then
                myXmlWriter.WriteElementString("methodName", "weblogUpdates.extendedPing")
                myXmlWriter.WriteStartElement("params")
                WriteParam(myXmlWriter, Name)
                WriteParam(myXmlWriter, WebsiteUrl)
                ' The extended form sends four parameters in this order: name, site URL, an empty
                ' string, then the RSS URL.
                WriteParam(myXmlWriter, (""))
                WriteParam(myXmlWriter, RssUrl)
                myXmlWriter.WriteEndElement()
            Else
                myXmlWriter.WriteElementString("methodName", "weblogUpdates.ping")
                myXmlWriter.WriteStartElement("params")
                WriteParam(myXmlWriter, Name)
                WriteParam(myXmlWriter, WebsiteUrl)
                myXmlWriter.WriteEndElement()
            End If
            myXmlWriter.WriteEndElement()
            myXmlWriter.WriteEndDocument()
        End Using

        Return sw.ToString()
    End Function

    Private Shared Sub WriteParam(ByVal w As XmlWriter, ByVal value As String)
        '<param>
        '<value>Somedomain.com</value>
        '</param>
        w.WriteStartElement("param")
        ' No type element is written inside value, so under XML-RPC the parameter is read as a
        ' string.
        w.WriteElementString("value", value)
        w.WriteEndElement()
    End Sub

End Class
End Namespace
