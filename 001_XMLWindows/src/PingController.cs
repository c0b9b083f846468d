/*
 * Sends update pings to web services and reports each outcome as a PingResult.
 * getPingServicesRemote downloads the JSON list of services. For each PingUrl, doPing builds one
 * request: a sitemap GET, a placeholder-filled GET or an XML-RPC POST. It then turns the reply
 * into a response code and message. AddXmlToRequest and WriteParam write XML-RPC bodies straight
 * into the request stream, and ReadXml parses XML-RPC replies. Exceptions raised while pinging are
 * caught and reported as code 999 with the exception message.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Xml;
using xml.core;
using xml.core.Pinger;

public class PingController
{
    /// <summary>
    /// Fetches the service list over HTTPS and deserializes it with Json.NET. Network or parse
    /// errors propagate to the caller.
    /// </summary>
    public List<PingUrl> getPingServicesRemote()
    {
        string result;

        using (var wc = new WebClient())
        {
            result = wc.DownloadString("https://xmlsitemapgenerator.org/free/getPingServices.aspx");
        }

        return JsonConvert.DeserializeObject<List<PingUrl>>(result);
    }

    public static PingResult doPing(PingSettings ps, PingUrl ping)
    {
        // ServiceName is set first so that even a failed ping names its service.
        var r = new PingResult();
        r.ServiceName = ping.ServiceName;

        HttpWebResponse resp = null;

        try
        {
            // Turning off Expect: 100-continue makes POSTs send their body at once instead of
            // waiting for an interim reply. This setting is process-wide.
            ServicePointManager.Expect100Continue = false;

            HttpWebRequest request;

            if (ping.Type == EnumPingType.HTTP_GCSE)
            {
                // HTTP_GCSE services get only the sitemap URL, URL-encoded into the <url>
                // placeholder. The request keeps the default GET method and timeout.
                request = (HttpWebRequest)WebRequest.Create(ping.PingUrl.Replace("<url>", HttpUtility.UrlEncode(ps.PingUrlSitemap)));
            }
            else
            {
                var pingUrlStr = ping.PingUrl;
                // Method 1 sends an XML-RPC extendedPing body by POST. Any other value fills the
                // name, url and rss placeholders, URL-encoded, into the URL and sends a GET.
                if (ping.Method == 1)
                {
                    request = (HttpWebRequest)WebRequest.Create(pingUrlStr);
                    request.Method = "POST";
                    // Only this POST branch sets a 4-second timeout; the other requests use the
                    // default.
                    request.Timeout = 4000;

                    request.ContentType = "text/xml";

                    // The body must be written before GetResponse is called. AddXmlToRequest opens
                    // the request stream itself and, with true, sends an extendedPing.
                    AddXmlToRequest(true, request, ps.WebsiteName, ps.WebsiteUrl, ps.PingUrlRss);
                }
                else
                {
                    pingUrlStr = pingUrlStr.Replace("<name>", HttpUtility.UrlEncode(ps.WebsiteName));
                    pingUrlStr = pingUrlStr.Replace("<url>", HttpUtility.UrlEncode(ps.WebsiteUrl));
                    pingUrlStr = pingUrlStr.Replace("<rss>", HttpUtility.UrlEncode(ps.PingUrlRss));
                    request = (HttpWebRequest)WebRequest.Create(pingUrlStr);
                    request.Method = "GET";
                }
            }

            request.UserAgent = "XmlSitemapGenerator - http://XmlSitemapGenerator.org";

            // Error statuses such as 404 or 500 make GetResponse throw a WebException, which the
            // catch reports as code 999.
            resp = (HttpWebResponse)request.GetResponse();

            if (resp != null)
            {
                if (resp.StatusCode == HttpStatusCode.OK)
                {
                    using (Stream respStream = resp.GetResponseStream())
                    using (var reader = new StreamReader(respStream, Encoding.Default))
                    {
                        r.responseContent = reader.ReadToEnd();
                    }

                    // Only XML_RPC replies are parsed. A 200 from any other type counts as success
                    // with the message OK.
                    if (ping.Type == EnumPingType.XML_RPC)
                    {
                        var t = "";
                        var flerror = false;
                        // A true flerror in the reply turns an HTTP 200 into 999. Otherwise 200 is
                        // kept with the service's message, which stays empty if the reply has
                        // none.
                        ReadXml(r.responseContent, ref t, ref flerror);
                        if (flerror)
                        {
                            r.responseCode = 999;
                            r.responseMessage = t;
                        }
                        else
                        {
                            r.responseCode = 200;
                            r.responseMessage = t;
                        }
                    }
                    else
                    {
                        r.responseCode = 200;
                        r.responseMessage = "OK";
                    }
                }
                else
                {
                    // OK is the only status that is read as success. Any other status that reaches
                    // here keeps its numeric code and status text.
                    r.responseCode = (int)resp.StatusCode;
                    r.responseMessage = resp.StatusDescription;
                }
            }
        }
        catch (Exception ex)
        {
            // 999 covers any request, network or parse failure, including malformed XML passed to
            // ReadXml.
            r.responseCode = 999;
            r.responseMessage = ex.Message;

            return r;
        }
        finally
        {
            // The response is closed on both success and failure, which releases its connection.
            if (resp != null)
            {
                resp.Close();
                resp.Dispose();
            }
        }

        return r;
    }

    /// <summary>
    /// Reads the name and value members of an XML-RPC response struct, matching names
    /// case-insensitively. Members that are absent leave Msg and flError unchanged.
    /// </summary>
    private static void ReadXml(string xml, ref string Msg, ref bool flError)
    {
        var doc = new XmlDocument();
        doc.LoadXml(xml);

        // The path is relative to the document, so only a methodResponse root matches. A reply
        // without params/struct members leaves both outputs unchanged.
        var nodes = doc.SelectNodes("methodResponse/params/param/value/struct/member");
        foreach (XmlNode n in nodes)
        {
            var x = n.SelectSingleNode("name");
            var s = x.InnerText.ToLower() ?? "";
            switch (s)
            {
                case "flerror":
                    x = n.SelectSingleNode("value/boolean");
                    // Accepts true or false text, and otherwise treats exactly 1 as true. For
                    // example, "1" fails TryParse and gives true, while "0" gives false.
                    if (!bool.TryParse(x.InnerText, out flError)) flError = x.InnerText.Trim() == "1";
                    break;
                case "message":
                    x = n.SelectSingleNode("value");
                    // InnerText of value covers both a nested <string> element and bare text.
                    Msg = x.InnerText;
                    break;
            }
        }
    }

    /// <summary>
    /// Writes the methodCall as indented UTF-8 straight into req's request stream; disposing the
    /// writer flushes it. Extended selects weblogUpdates.extendedPing with four params (name, url,
    /// an empty third, rss); otherwise it selects weblogUpdates.ping with name and url.
    /// </summary>
    private static string AddXmlToRequest(bool Extended, HttpWebRequest req, string Name, string WebsiteUrl, string RssUrl)
    {
        var w = new StringWriter();
        var settings = new XmlWriterSettings
        {
            Encoding = System.Text.Encoding.UTF8,
            Indent = true
        };
        using (var xmlWriter = XmlWriter.Create(req.GetRequestStream(), settings))
        {
            xmlWriter.WriteStartDocument();
            xmlWriter.WriteStartElement("methodCall");
            if (Extended)
            {
                xmlWriter.WriteElementString("methodName", "weblogUpdates.extendedPing");
                xmlWriter.WriteStartElement("params");
                WriteParam(xmlWriter, Name);
                WriteParam(xmlWriter, WebsiteUrl);
                // The third extendedPing parameter is sent empty, so the feed URL goes fourth.
                WriteParam(xmlWriter, "");
                WriteParam(xmlWriter, RssUrl);
                xmlWriter.WriteEndElement();
            }
            else
            {
                xmlWriter.WriteElementString("methodName", "weblogUpdates.ping");
                xmlWriter.WriteStartElement("params");
                WriteParam(xmlWriter, Name);
                WriteParam(xmlWriter, WebsiteUrl);
                xmlWriter.WriteEndElement();
            }
            xmlWriter.WriteEndElement();
            xmlWriter.WriteEndDocument();
        }
        return w.ToString();
    }

    /// <summary>
    /// Each value is written as &lt;param&gt;&lt;value&gt;text&lt;/value&gt;&lt;/param&gt;, with
    /// the text escaped by WriteElementString. No type element is added, and XML-RPC reads such a
    /// value as a string.
    /// </summary>
    private static void WriteParam(XmlWriter w, string value)
    {
        w.WriteStartElement("param");
        w.WriteElementString("value", value);
        w.WriteEndElement();
    }
}
