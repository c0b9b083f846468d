using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using xml.core.Indexer;
using xml.core.Maps;
using xml.core.Url;
using xml.indexer;
using xml.indexer.Maps;
using xml.indexer.MapWriters;
using Xunit;

namespace XML_Windows.Tests
{
    /// <summary>
    /// The jobs xml.indexer offers the program's windows on a stored crawl: maps, reviewing and
    /// editing the crawl, and writing the sitemap files. Each test makes its own map of a site it
    /// serves, spidered as the Spider window does.
    /// </summary>
    public class StoredCrawlTests
    {
        static readonly string User = Helpers.getUserId();
        // The program's folder, with the sitemap.htm template (under the runner Helpers.AppPath is the runner's).
        static readonly string Bin = Path.GetDirectoryName(typeof(DAL).Assembly.Location);

        // The schema is the program's: readied in a domain of its own, whose names (and with them
        // the backup folder) are the program's, as a start of the program does.
        static StoredCrawlTests()
        {
            AppDomain domain = AppDomain.CreateDomain("init", null, new AppDomainSetup { ApplicationBase = Bin });
            domain.DoCallBack(() => new DAL().InitialiseDatabase());
            AppDomain.Unload(domain);
        }

        static byte[] Html(string title, string body)
        {
            return Encoding.UTF8.GetBytes("<html><head><title>" + title + "</title><meta name='description' content='about " + title + "'></head><body>" + body + "</body></html>");
        }

        /// <summary>A home page linking a.html, b.html, a missing page and an image; a.html links b.html.</summary>
        static TestSite Site()
        {
            var site = new TestSite();
            site.Add("", Html("Home", "<a href='a.html'>a</a> <a href='b.html'>b</a> <a href='missing.html'>m</a> <img src='logo.png' alt='Logo'>"), "text/html");
            site.Add("a.html", Html("A", "<a href='b.html'>b</a>"), "text/html");
            site.Add("b.html", Html("B", "<a href='./'>home</a>"), "text/html");
            site.Add("logo.png", new byte[] { 137, 80, 78, 71, 13, 10, 26, 10 }, "image/png");
            return site;
        }

        static MapSettings NewMap(string startUrl)
        {
            var map = new MapSettings { StartUrl = startUrl, MapName = "test", ImagesInclude = EnumImagesInclude.AllImages };
            new MapController().SaveMap(User, map);
            return map;
        }

        /// <summary>Spiders the map and saves the crawl as Spider.doSpider does; returns the log.</summary>
        static List<xml.core.LogItem> Spider(MapSettings map)
        {
            var editor = new EditorManager();
            var idx = new xml.indexer.Indexer.Indexer(new IndexerSettings { SpiderTimeout = 9999, RequestTimeout = 99 });
            map.MaxThreads = 20;
            map.usageProfile = new UsageProfile { ExternalUrls = false, MaxUrls = 9999999 };
            idx.StartIndexing(map, editor.GetExistingUrls(map.MapId));
            editor.SaveUrls(map.MapId, idx.AllUrlsForSaving);
            return idx.log;
        }

        static string At(TestSite site, string page) { return new Uri(site.Root + page).AbsolutePath; }

        static DataRow Row(DataSet ds, string pageUrl) { return ds.Tables[0].Rows.Cast<DataRow>().Single(r => (string)r["PageUrl"] == pageUrl); }

        static string NewFolder() { return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName + Path.DirectorySeparatorChar; }

        static string WriteAll(MapSettings map, List<xml.core.LogItem> log = null)
        {
            string output = NewFolder();
            new MapWriter().WriteAllMaps(Bin, output, map, new EditorManager().getAllUrls(map.MapId), log ?? new List<xml.core.LogItem>());
            return output;
        }

        static readonly XNamespace Sm = "http://www.sitemaps.org/schemas/sitemap/0.9";
        static readonly XNamespace Img = "http://www.google.com/schemas/sitemap-image/1.1";

        static XElement UrlEntry(string output, string loc)
        {
            return XDocument.Load(output + "sitemap.xml").Root.Elements(Sm + "url").SingleOrDefault(u => (string)u.Element(Sm + "loc") == loc);
        }

        // ---- Maps ----

        [Fact]
        public void MapIsSavedReadUpdatedStampedAndListed()
        {
            var controller = new MapController();
            string start = "http://127.0.0.1/" + Guid.NewGuid().ToString("N") + "/";
            var map = new MapSettings { StartUrl = start, MapName = "first", Title = "One" };
            long id = controller.SaveMap(User, map);
            Assert.True(id > 0);
            Assert.Equal(id, map.MapId);

            map.MapName = "second";
            map.Title = "Two";
            Assert.Equal(id, controller.SaveMap(User, map));
            controller.UpdateLastIndexed(User, id);

            MapSettings read = controller.GetMap(User, id);
            Assert.Equal(start, read.StartUrl);
            Assert.Equal("second", read.MapName);
            Assert.Equal("Two", read.Title);
            Assert.Equal(User, read.UserId);
            Assert.InRange(read.LastIndexed, DateTime.Now.AddMinutes(-5), DateTime.Now.AddMinutes(1));
            MapSummary listed = new EditorManager().GetMaps(User).Single(m => m.MapId == id);
            Assert.Equal(start, listed.StartUrl);
        }

        [Fact]
        public void MapBelongsToItsUserAndADeletedMapIsNoLongerListed()
        {
            var controller = new MapController();
            MapSettings map = NewMap("http://127.0.0.1/" + Guid.NewGuid().ToString("N") + "/");
            string other = Guid.NewGuid().ToString();

            Assert.Null(controller.GetMap(other, map.MapId));
            Assert.DoesNotContain(new EditorManager().GetMaps(other), m => m.MapId == map.MapId);
            Assert.False(controller.DeleteMap(other, map.MapId));
            Assert.Contains(new EditorManager().GetMaps(User), m => m.MapId == map.MapId);

            Assert.True(controller.DeleteMap(User, map.MapId));
            Assert.DoesNotContain(new EditorManager().GetMaps(User), m => m.MapId == map.MapId);
        }

        // ---- The program's data layers ----

        [Fact]
        public void LastSessionIsTheNewestOfTheMapsOwnCrawls()
        {
            long map = -DateTime.Now.Ticks;
            ProgramTests.Scalar("INSERT INTO tbl_Spider_Urls (MapId, SessionGuid, DateAdded) VALUES (@p0, 'a', '2001-01-01'), (@p1, 'b', '2001-01-02')", map, map - 1);
            Assert.Equal("a", new DAL().getLastSession(map));
            ProgramTests.Scalar("DELETE FROM tbl_Spider_Urls WHERE MapId IN (@p0, @p1)", map, map - 1);
        }

        [Fact]
        public void DataLayerCountsListsAndBacksUpAUsersMaps()
        {
            AppDomain domain = AppDomain.CreateDomain("data", null, new AppDomainSetup { ApplicationBase = Bin });
            domain.DoCallBack(() =>
            {
                var dal = new data.DAL();
                dal.InitialiseDatabase();
                string user = Guid.NewGuid().ToString(), backup = Path.GetTempFileName() + ".sqllite";
                MapSettings[] maps = { new MapSettings(), new MapSettings() };
                pageUrlResponse[] pages = { new pageUrlResponse { Url = "/", Type = UrlTypeId.Page, sitemap = true, isInternal = true, responseCode = 200 }, new pageUrlResponse { Url = "/" } };
                Guid[] sessions = { Guid.NewGuid(), Guid.NewGuid() };
                for (int i = 0; i < 2; i++)
                {
                    maps[i].MapId = dal.xml_AddMap(user, maps[i]);
                    pages[i].pageId = Guid.NewGuid();
                    dal.xml_AddUrl(sessions[i], maps[i].MapId, pages[i]);
                }
                long map = maps[0].MapId;
                dal.xml_AddImage(map, sessions[0], pages[0].pageId, new htmlimage { Url = "/i.png" });
                dal.xml_RelationshipsUpdate(sessions[1], maps[1].MapId, pages[1].pageId, pages[1].pageId);
                dal.xml_RelationshipsUpdate(sessions[0], map, pages[0].pageId, pages[0].pageId);
                dal.xml_RelationshipsDelete(sessions[0], map);
                var db = new xml.core.DataBase(new data.ProviderSQLite());
                IDbCommand deleted = db.createCommand(CommandType.Text, "SELECT Deleted FROM tbl_Relationships WHERE MapId = @MapId");
                db.addInParameter(deleted, "@MapId", DbType.Int64, maps[1].MapId);
                DataSet ds = dal.GetPages(map);
                ds.Tables[0].Rows[0]["Exclude"] = true;
                dal.UpdateUrls(ds);
                dal.UpdateLastIndexed(user, map);
                dal.backup(backup);
                bool refused = false;
                try { dal.xml_SaveMapFromSession(user, sessions[0]); } catch (NotSupportedException) { refused = true; }
                AppDomain.CurrentDomain.SetData("r", string.Join(" ", refused, db.executeScalar(deleted), dal.xml_GetMapCount(user), dal.xml_GetUrlCount(user), dal.xml_GetMaps(user).Count,
                    dal.xml_GetExistingUrlsOLD(map).Count, dal.xml_GetExistingUrls(map).Count, dal.xml_GetExistingImages(map).Count, dal.getLastSession(map) == sessions[0].ToString(),
                    dal.GetPages(map).Tables[0].Rows[0]["Exclude"], dal.getErrors(map, pages[0].pageId.ToString()).Tables[0].Rows.Count, dal.GetImagesForExport(map).Count,
                    dal.GetAllUrlsForExport(map).Read(), dal.xml_GetMap(user, map).LastIndexed > DateTime.Today, dal.xml_UpdateMap(user, maps[0]), dal.xml_DeleteMap(user, maps[1].MapId),
                    new FileInfo(backup).Length > 0));
                File.Delete(backup);
            });
            Assert.Equal("True False 2 1 2 1 1 1 True True 0 0 False True True True True", domain.GetData("r"));
            AppDomain.Unload(domain);
        }

        // ---- Review and edit a crawl ----

        [Fact]
        public void CrawlIsReviewedAndItsEditsAreSaved()
        {
            using (var site = Site())
            {
                MapSettings map = NewMap(site.Root);
                Spider(map);
                var editor = new EditorManager();

                DataSet pages = editor.GetPages(map.MapId);
                Assert.Equal(new[] { At(site, ""), At(site, "a.html"), At(site, "b.html") }, pages.Tables[0].Rows.Cast<DataRow>().Select(r => (string)r["PageUrl"]));
                DataRow a = Row(pages, At(site, "a.html"));
                Assert.Equal("A", a["PageTitle"]);
                a["Exclude"] = true;
                a["Frequency"] = "weekly";
                a["Priority"] = "0.8";
                a["PageTitle"] = "A edited";
                a["PageDescription"] = "about A edited";
                Assert.True(editor.SavePages(pages));

                a = Row(editor.GetPages(map.MapId), At(site, "a.html"));
                Assert.Equal(new object[] { true, "weekly", "0.8", "A edited", "about A edited" }, new[] { "Exclude", "Frequency", "Priority", "PageTitle", "PageDescription" }.Select(c => a[c]));

                DataSet images = editor.GetImages(map.MapId);
                DataRow logo = Row(images, At(site, "logo.png"));
                Assert.Equal("Logo", logo["PageTitle"]);
                logo["Exclude"] = true;
                logo["PageTitle"] = "Logo edited";
                logo["PageDescription"] = "the logo";
                Assert.True(editor.SaveImages(images));
                logo = Row(editor.GetImages(map.MapId), At(site, "logo.png"));
                Assert.Equal(new object[] { true, "Logo edited", "the logo" }, new[] { "Exclude", "PageTitle", "PageDescription" }.Select(c => logo[c]));

                DataRow error = editor.GetErrors(map.MapId).Tables[0].Rows.Cast<DataRow>().Single();
                Assert.Equal(At(site, "missing.html"), error["PageUrl"]);
                Assert.Equal(At(site, ""), error["ParentUrl"]);
                Assert.Equal(404L, Convert.ToInt64(error["StatusId"]));
                string home = (string)Row(pages, At(site, ""))["UrlId"];
                Assert.Equal(At(site, "missing.html"), editor.GetErrors(map.MapId, home).Tables[0].Rows.Cast<DataRow>().Single()["PageUrl"]);
                Assert.Empty(editor.GetErrors(map.MapId, (string)a["UrlId"]).Tables[0].Rows);
            }
        }

        // ---- Sitemap files ----

        [Fact]
        public void SitemapFilesAreWrittenFromTheStoredCrawl()
        {
            using (var site = Site())
            {
                MapSettings map = NewMap(site.Root);
                List<xml.core.LogItem> log = Spider(map);
                string output = WriteAll(map, log);

                string[] files = { "sitemap.xml", "sitemap.xml.gz", "sitemap.htm", "rss.xml", "rss.xml.gz", "sitemap.txt", "robots.txt", "errors.htm", "log.htm", "sitemaps.zip" };
                Assert.Equal(files.OrderBy(f => f), Directory.GetFiles(output).Select(Path.GetFileName).OrderBy(f => f));
                string[] locs = new[] { "", "a.html", "b.html" }.Select(p => map.Domain + At(site, p)).ToArray();
                Assert.Equal(locs.OrderBy(l => l), XDocument.Load(output + "sitemap.xml").Root.Elements(Sm + "url").Select(u => (string)u.Element(Sm + "loc")).OrderBy(l => l));
                Assert.Equal(locs.OrderBy(l => l), File.ReadAllLines(output + "sitemap.txt").OrderBy(l => l));
                Assert.Contains("Sitemap: " + map.Domain + "/sitemap.xml", File.ReadAllText(output + "robots.txt"));
                Assert.Contains(">B</span>", File.ReadAllText(output + "sitemap.htm"));
                Assert.Contains(map.Domain + At(site, "a.html"), File.ReadAllText(output + "rss.xml"));
                Assert.Contains(At(site, "b.html"), File.ReadAllText(output + "log.htm"));
                Assert.Contains("<td rowspan=1>" + At(site, "") + "</td><td>" + At(site, "missing.html") + "</td><td>404</td>", File.ReadAllText(output + "errors.htm"));
                Assert.Equal(map.Domain + At(site, "logo.png"), (string)UrlEntry(output, locs[0]).Element(Img + "image").Element(Img + "loc"));
                using (var zip = new ICSharpCode.SharpZipLib.Zip.ZipFile(output + "sitemaps.zip"))
                    Assert.Equal(files.Length - 1, (int)zip.Count);
            }
        }

        [Fact]
        public void AnotherMapsCrawlLeavesTheFirstMapsFilesWhole()
        {
            using (var site = Site())
            using (var other = Site())
            {
                MapSettings map = NewMap(site.Root);
                Spider(map);
                Spider(NewMap(other.Root));

                string output = WriteAll(map);
                Assert.NotNull(UrlEntry(output, map.Domain + At(site, "")).Element(Img + "image"));
                Assert.Contains(At(site, "missing.html"), File.ReadAllText(output + "errors.htm"));
            }
        }

        [Fact]
        public void ImageCaptionIsTheImagesDescription()
        {
            using (var site = Site())
            {
                MapSettings map = NewMap(site.Root);
                Spider(map);
                var editor = new EditorManager();
                DataSet images = editor.GetImages(map.MapId);
                Row(images, At(site, "logo.png"))["PageDescription"] = "the logo";
                editor.SaveImages(images);

                XElement image = UrlEntry(WriteAll(map), map.Domain + At(site, "")).Element(Img + "image");
                Assert.Equal("Logo", (string)image.Element(Img + "title"));
                Assert.Equal("the logo", (string)image.Element(Img + "caption"));
            }
        }

        [Fact]
        public void SitemapLeavesOutExcludedPagesAndImagesWhenTheMapHasNone()
        {
            using (var site = Site())
            {
                MapSettings map = NewMap(site.Root);
                Spider(map);
                var editor = new EditorManager();
                DataSet pages = editor.GetPages(map.MapId);
                Row(pages, At(site, "a.html"))["Exclude"] = true;
                editor.SavePages(pages);
                map.ImagesInclude = EnumImagesInclude.None;

                string output = WriteAll(map);
                Assert.Null(UrlEntry(output, map.Domain + At(site, "a.html")));
                Assert.DoesNotContain(At(site, "a.html"), File.ReadAllText(output + "sitemap.txt"));
                Assert.DoesNotContain("image", File.ReadAllText(output + "sitemap.xml"));
                Assert.NotNull(UrlEntry(output, map.Domain + At(site, "b.html")));
            }
        }

        [Theory]
        [InlineData("default", "default", "daily", "0.3", "daily", "0.3")]
        [InlineData("monthly", "0.9", "daily", "0.3", "monthly", "0.9")]
        [InlineData("default", "default", "not set", "", null, null)]
        [InlineData("not set", "not set", "daily", "0.3", null, null)]
        public void ChangefreqAndPriorityFollowThePageElseTheMap(string pageFrequency, string pagePriority, string mapFrequency, string mapPriority, string changefreq, string priority)
        {
            using (var site = Site())
            {
                MapSettings map = NewMap(site.Root);
                Spider(map);
                var editor = new EditorManager();
                DataSet pages = editor.GetPages(map.MapId);
                DataRow b = Row(pages, At(site, "b.html"));
                b["Frequency"] = pageFrequency;
                b["Priority"] = pagePriority;
                editor.SavePages(pages);
                map.Frequency = mapFrequency;
                map.Priority = mapPriority;

                XElement url = UrlEntry(WriteAll(map), map.Domain + At(site, "b.html"));
                Assert.Equal(changefreq, (string)url.Element(Sm + "changefreq"));
                Assert.Equal(priority, (string)url.Element(Sm + "priority"));
            }
        }

        [Theory]
        [InlineData(EnumModifiedDate.NoDate, null)]
        [InlineData(EnumModifiedDate.LastMod, "2019-03-04")]
        [InlineData(EnumModifiedDate.ModifiedDate, "2020-05-06")]
        [InlineData(EnumModifiedDate.TodaysDate, "today")]
        public void LastmodFollowsTheMapsModifiedDateTypeAndPubDateIsUtcInTheInvariantCulture(EnumModifiedDate type, string lastmod)
        {
            using (var site = Site())
            {
                MapSettings map = NewMap(site.Root);
                Spider(map);
                var editor = new EditorManager();
                DataSet pages = editor.GetPages(map.MapId);
                Row(pages, At(site, "b.html"))["DateModified"] = "2020-05-06";
                editor.SavePages(pages);
                map.ModifiedDateType = type;
                map.ModifiedDate = new DateTime(2019, 3, 4);
                CultureInfo culture = CultureInfo.CurrentCulture;
                CultureInfo.CurrentCulture = new CultureInfo("fr-FR");
                string output;
                try { output = WriteAll(map); }
                finally { CultureInfo.CurrentCulture = culture; }

                XElement url = UrlEntry(output, map.Domain + At(site, "b.html"));
                Assert.Equal(lastmod == "today" ? DateTime.Now.ToString("yyyy-MM-dd") : lastmod, (string)url.Element(Sm + "lastmod"));
                string pubDate = new DateTime(2020, 5, 6).ToUniversalTime().ToString("ddd, dd MMM yyyy HH:mm:ss", CultureInfo.InvariantCulture) + " Z";
                Assert.Contains("<pubDate>" + pubDate + "</pubDate>", File.ReadAllText(output + "rss.xml"));
            }
        }
    }
}
