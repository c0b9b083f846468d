using System;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using xml.core.Pinger;
using Xunit;

namespace XML_Windows.Tests
{
    public class PingTests
    {
        /// <summary>Answers one request on 127.0.0.1; seen gives back "METHOD rawurl", the content type and the body.</summary>
        static HttpListener ServeOnce(int status, string reply, out string root, out Task<string[]> seen)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            root = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            var l = new HttpListener();
            l.Prefixes.Add(root);
            l.Start();
            seen = Task.Run(() =>
            {
                var ctx = l.GetContext();
                string body = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                byte[] b = Encoding.UTF8.GetBytes(reply);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentLength64 = b.Length;
                ctx.Response.OutputStream.Write(b, 0, b.Length);
                ctx.Response.Close();
                return new[] { ctx.Request.HttpMethod + " " + ctx.Request.RawUrl, ctx.Request.ContentType, body };
            });
            return l;
        }

        static string Reply(int flerror, string message)
        {
            return "<methodResponse><params><param><value><struct>" +
                "<member><name>flerror</name><value><boolean>" + flerror + "</boolean></value></member>" +
                "<member><name>message</name><value>" + message + "</value></member></struct></value></param></params></methodResponse>";
        }

        static readonly PingSettings Site = new PingSettings { WebsiteName = "Ann & Co", WebsiteUrl = "http://site.test/", PingUrlRss = "http://site.test/rss.xml", PingUrlSitemap = "http://site.test/sitemap.xml?a=1&b=2" };

        [Fact]
        public void SitemapPing()
        {
            using (ServeOnce(200, "thanks", out string root, out var seen))
            {
                var r = PingController.doPing(Site, new PingUrl { ServiceName = "S", Type = EnumPingType.HTTP_GCSE, PingUrl = root + "ping?sitemap=<url>" });
                Assert.Equal("GET /ping?sitemap=http%3a%2f%2fsite.test%2fsitemap.xml%3fa%3d1%26b%3d2", seen.Result[0]);
                Assert.Equal(new[] { "S", "200", "OK", "thanks" }, new[] { r.ServiceName, r.responseCode.ToString(), r.responseMessage, r.responseContent });
            }
        }

        [Theory]
        [InlineData(0, 200, "Thanks for the ping")]
        [InlineData(1, 999, "Bad ping")]
        public void XmlRpcPingPostsExtendedPing(int flerror, int code, string message)
        {
            using (ServeOnce(200, Reply(flerror, message), out string root, out var seen))
            {
                var r = PingController.doPing(Site, new PingUrl { Type = EnumPingType.XML_RPC, Method = 1, PingUrl = root + "RPC2" });
                Assert.Equal(new[] { "POST /RPC2", "text/xml" }, seen.Result.Take(2));
                var call = XDocument.Parse(seen.Result[2]).Root;
                Assert.Equal("weblogUpdates.extendedPing", call.Element("methodName").Value);
                Assert.Equal(new[] { "Ann & Co", "http://site.test/", "", "http://site.test/rss.xml" }, call.Descendants("value").Select(v => v.Value));
                Assert.Equal(new[] { code.ToString(), message }, new[] { r.responseCode.ToString(), r.responseMessage });
            }
        }

        [Fact]
        public void OtherMethodFillsTemplateIntoGet()
        {
            using (ServeOnce(200, Reply(0, "ok"), out string root, out var seen))
            {
                var r = PingController.doPing(Site, new PingUrl { Type = EnumPingType.XML_RPC, Method = 2, PingUrl = root + "p?name=<name>&url=<url>&rss=<rss>" });
                Assert.Equal("GET /p?name=Ann+%26+Co&url=http%3a%2f%2fsite.test%2f&rss=http%3a%2f%2fsite.test%2frss.xml", seen.Result[0]);
                Assert.Equal(new[] { "200", "ok" }, new[] { r.responseCode.ToString(), r.responseMessage });
            }
        }

        [Fact]
        public void ErrorStatusAndRefusedConnectionGive999()
        {
            var ping = new PingUrl { Type = EnumPingType.HTTP_GCSE };
            using (ServeOnce(500, "down", out string root, out var seen))
            {
                ping.PingUrl = root + "?u=<url>";
                Assert.Equal(999, PingController.doPing(Site, ping).responseCode);
                seen.Wait();
            }
            var refused = PingController.doPing(Site, ping);
            Assert.Equal(999, refused.responseCode);
            Assert.False(string.IsNullOrEmpty(refused.responseMessage));
        }
    }

    public class ImageTests : IDisposable
    {
        readonly string folder = Path.Combine(Path.GetTempPath(), "imgtest-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;

        public ImageTests() { Directory.CreateDirectory(folder); }

        public void Dispose() { Directory.Delete(folder, true); }

        static byte[] Png(int w, int h)
        {
            using (var b = new Bitmap(w, h))
            using (var ms = new MemoryStream())
            {
                b.Save(ms, ImageFormat.Png);
                return ms.ToArray();
            }
        }

        static Size Jpeg(string file)
        {
            using (var img = Image.FromFile(file))
            {
                Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid);
                return img.Size;
            }
        }

        [Fact]
        public void GetImagesSavesThumbnails()
        {
            using (var site = new TestSite())
            {
                site.Add("a.png", Png(600, 400), "image/png");
                site.Add("b.png", Png(100, 50), "image/png");
                var dt = new DataTable();
                dt.Columns.Add("Url");
                foreach (var u in new[] { "a.png", "b.png", "old.png" }) dt.Rows.Add(site.Root + u);
                File.WriteAllText(folder + ImageProcessor.getFilename(site.Root + "old.png"), "kept");
                var p = new ImageProcessor();
                int raised = 0;
                p.ImagesDownloaded += () => raised++;
                p.GetImages("unused", dt, folder);
                Assert.Equal(1, raised);
                Assert.Equal(new Size(300, 200), Jpeg(folder + ImageProcessor.getFilename(site.Root + "a.png")));
                Assert.Equal(new Size(100, 50), Jpeg(folder + ImageProcessor.getFilename(site.Root + "b.png")));
                Assert.Equal("kept", File.ReadAllText(folder + ImageProcessor.getFilename(site.Root + "old.png")));
            }
        }

        [Theory]
        [InlineData(true, 200, 300)]
        [InlineData(false, 300, 300)]
        public void GetImageFitsWithin300(bool preserve, int w, int h)
        {
            using (var site = new TestSite())
            {
                site.Add("tall.png", Png(400, 600), "image/png");
                Assert.True(new ImageProcessor { preserveAspectRatio = preserve }.GetImage(site.Root + "tall.png", folder + "t.jpg"));
                Assert.Equal(new Size(w, h), Jpeg(folder + "t.jpg"));
            }
        }

        [Fact]
        public void GetImagesNeedsNoHandler()
        {
            var dt = new DataTable();
            dt.Columns.Add("Url");
            new ImageProcessor().GetImages("unused", dt, folder);
        }

        [Fact]
        public void SecureImageUrlGivesTheSameFileName()
        {
            Assert.Equal(ImageProcessor.getFilename("http://site.test/a.png"), ImageProcessor.getFilename("https://site.test/a.png"));
        }

        [Fact]
        public void BrokenImageGivesFalse()
        {
            using (var site = new TestSite())
            {
                site.Add("broken.png", Encoding.UTF8.GetBytes("not an image"), "image/png");
                var p = new ImageProcessor();
                Assert.False(p.GetImage(site.Root + "broken.png", folder + "x.jpg"));
                Assert.False(p.GetImage(site.Root + "missing.png", folder + "x.jpg"));
                Assert.False(File.Exists(folder + "x.jpg"));
            }
        }
    }
}
