using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using xml.core.Maps;
using Xunit;

namespace XML_Windows.Tests
{
    /// <summary>
    /// The Spider window of a running program, reached from a test: it lives in the program's
    /// domain, and each call runs on the window's own thread.
    /// </summary>
    public class Window : MarshalByRefObject
    {
        static Form Form { get { return Application.OpenForms.Count == 0 ? null : Application.OpenForms[0]; } }
        public bool Shown { get { Form f = Form; return f != null && f.IsHandleCreated; } }
        static object On(Func<Form, object> act) { return Form.Invoke(new Func<object>(() => act(Form))); }
        public string Text(string control) { return (string)On(f => f.Controls[control].Text); }
        public bool Enabled(string control) { return (bool)On(f => f.Controls[control].Enabled); }
        public void Click(string button) { On(f => { ((Button)f.Controls[button]).PerformClick(); return null; }); }
        public void Close() { On(f => { f.Close(); return null; }); }
    }

    /// <summary>
    /// Runs XML_Windows.exe as a user does: its Main in an application domain of its own, so that
    /// Application.CompanyName and ProductName, and with them the data folder, are the program's.
    /// </summary>
    sealed class App : IDisposable
    {
        static readonly string Bin = Path.GetDirectoryName(typeof(App).Assembly.Location);
        readonly Thread main;
        Exception error;
        public int ExitCode = -1;
        public readonly Window Window;

        public App(params string[] args)
        {
            AppDomain domain = AppDomain.CreateDomain("XML_Windows", null, new AppDomainSetup { ApplicationBase = Bin, ConfigurationFile = Path.Combine(Bin, "XML_Windows.exe.config") });
            Window = (Window)domain.CreateInstanceAndUnwrap(typeof(Window).Assembly.FullName, typeof(Window).FullName);
            main = new Thread(() => { try { ExitCode = domain.ExecuteAssembly(Path.Combine(Bin, "XML_Windows.exe"), args); } catch (Exception e) { error = e; } });
            main.SetApartmentState(ApartmentState.STA);
            main.Start();
            ProgramTests.Until(() => !main.IsAlive || Window.Shown);
        }

        public void Dispose()
        {
            if (main.IsAlive) Window.Close();
            main.Join();
            if (error != null) throw error;
        }
    }

    public class ProgramTests
    {
        static readonly string DataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Example Software", "G-Mapper");

        internal static void Until(Func<bool> done)
        {
            for (int i = 0; !done(); i++)
            {
                if (i == 600) throw new TimeoutException();
                Thread.Sleep(100);
            }
        }

        internal static object Scalar(string sql, params object[] values)
        {
            var db = xml.indexer.Connection.DAL.CreateDatabase();
            var cmd = db.GetSqlStringCommand(sql);
            for (int i = 0; i < values.Length; i++) db.AddInParameter(cmd, "@p" + i, values[i] is long ? DbType.Int64 : DbType.String, values[i]);
            return db.ExecuteScalar(cmd);
        }

        static long MapId(string root) { return (long)Scalar("SELECT MapId FROM tbl_Maps WHERE Root = @p0", root); }

        static object Url(long map, string url, string column) { return Scalar("SELECT " + column + " FROM tbl_Spider_Urls WHERE MapId = @p0 AND PageUrl = @p1", map, url); }

        static string NewFolder() { return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName; }

        static void Spider(Window window)
        {
            window.Click("btnSpider");
            Until(() => window.Text("txtProgress").StartsWith("Saving complete."));
        }

        [Fact]
        public void StartReadiesAFreshDatabaseAndFindsTheSavedMap()
        {
            var usage = new App();
            usage.Dispose();
            Assert.Equal(1, usage.ExitCode);

            // The database is shared machine-wide: it is moved aside for a fresh one and put back.
            string aside = NewFolder();
            Directory.CreateDirectory(DataFolder);
            Func<string[]> ours = () => Directory.GetFiles(DataFolder).Where(f => f.EndsWith("data.sqllite") || Path.GetFileName(f).StartsWith("bak_")).ToArray();
            foreach (string f in ours()) File.Move(f, Path.Combine(aside, Path.GetFileName(f)));
            try
            {
                string url = "http://127.0.0.1/" + Guid.NewGuid().ToString("N") + "/";
                using (new App(url, aside)) { }
                using (new App(url, aside)) { }

                Assert.Equal(3L, Scalar("SELECT Version FROM tbl_System"));
                Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name = 'tbl_Relationships'"));
                Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM pragma_table_info('tbl_System') WHERE name = 'RegisteredEmail'"));
                Assert.Single(Directory.GetFiles(DataFolder, "bak_*.sqllite"));
                Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tbl_Maps WHERE Root = @p0", url));
            }
            finally
            {
                foreach (string f in ours()) File.Delete(f);
                foreach (string f in Directory.GetFiles(aside)) File.Move(f, Path.Combine(DataFolder, Path.GetFileName(f)));
            }
        }

        [Fact]
        public void SpiderSavesTheSiteAndMarksARemovedPage()
        {
            using (var site = new TestSite())
            {
                site.Add("", "<a href='a.html'>a</a> <a href='b.html'>b</a> <img src='logo.png' alt='logo'>");
                site.Add("a.html", "<a href='./'>home</a>");
                site.Add("b.html", "<a href='./'>home</a>");
                site.Add("logo.png", new byte[] { 137, 80, 78, 71, 13, 10, 26, 10 }, "image/png");
                // The map was saved before, with its images indexed (those with an alt text).
                new xml.indexer.Maps.MapController().SaveMap(Helpers.getUserId(), new MapSettings { StartUrl = site.Root, ImagesInclude = EnumImagesInclude.AltTag });
                string output = NewFolder();
                using (var app = new App(site.Root, output))
                {
                    Spider(app.Window);

                    Assert.Contains(site.Root + "a.html" + Environment.NewLine, app.Window.Text("txtProgress"));
                    Assert.Equal("4", app.Window.Text("txtUrls"));
                    long map = MapId(site.Root);
                    string root = new Uri(site.Root).AbsolutePath;
                    string[] urls = { root, root + "a.html", root + "b.html", root + "logo.png" };
                    object[] ids = urls.Select(u => Url(map, u, "UrlId")).ToArray();
                    Assert.DoesNotContain(null, ids);
                    Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tbl_Relationships WHERE MapId = @p0 AND Parent = @p1 AND Child = @p2", map, ids[0], ids[3]));
                    Assert.Contains("<h1>Sitemap Log Report</h1>", File.ReadAllText(Assert.Single(Directory.GetFiles(output, "log-*.htm"))));
                    Assert.NotEqual(DBNull.Value, Scalar("SELECT DateIndexed FROM tbl_Maps WHERE MapId = @p0", map));

                    site.Add("", "<a href='a.html'>a</a> <img src='logo.png' alt='logo'>");
                    site.Remove("b.html");
                    Spider(app.Window);

                    Assert.Equal(ids, urls.Select(u => Url(map, u, "UrlId")));
                    Assert.Equal(99L, Convert.ToInt64(Url(map, urls[2], "StatusId")));
                    Assert.Equal(200L, Convert.ToInt64(Url(map, urls[1], "StatusId")));
                }
            }
        }

        [Fact]
        public void StopEndsTheCrawlSavesNothingAndLeavesTheWindowReady()
        {
            using (var site = new TestSite())
            {
                site.Add("", string.Concat(Enumerable.Range(0, 60).Select(i => "<a href='p" + i + ".html'>p</a> ")));
                for (int i = 0; i < 60; i++) site.Add("p" + i + ".html", "page");
                site.DelayMs = 1500;
                string output = NewFolder();
                using (var app = new App(site.Root, output))
                {
                    app.Window.Click("btnSpider");
                    // The count and the address list of a page are set one after the other; the list is the later.
                    Until(() => app.Window.Text("txtProgress").StartsWith(site.Root));
                    app.Window.Click("btnCancel");
                    Until(() => app.Window.Enabled("btnSpider"));

                    Assert.False(app.Window.Enabled("btnCancel"));
                    Assert.StartsWith("Spidering stopped.", app.Window.Text("txtProgress"));
                    long map = MapId(site.Root);
                    Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tbl_Spider_Urls WHERE MapId = @p0", map));
                    Assert.Empty(Directory.GetFiles(output));
                    Assert.Equal(DBNull.Value, Scalar("SELECT DateIndexed FROM tbl_Maps WHERE MapId = @p0", map));

                    site.DelayMs = 0;
                    Spider(app.Window);
                    Assert.Equal(61L, Scalar("SELECT COUNT(*) FROM tbl_Spider_Urls WHERE MapId = @p0", map));
                }
            }
        }

        [Fact]
        public void StopRightAfterSpiderStopsTheCrawl()
        {
            using (var site = new TestSite())
            {
                site.Add("", "<a href='a.html'>a</a>");
                site.DelayMs = 1500;
                using (var app = new App(site.Root, NewFolder()))
                {
                    // A write held on the database keeps the crawl loading the map's saved URLs.
                    using (var hold = new System.Data.SQLite.SQLiteConnection("Data Source=" + Path.Combine(DataFolder, "data.sqllite")))
                    using (var begin = new System.Data.SQLite.SQLiteCommand("BEGIN EXCLUSIVE", hold))
                    {
                        hold.Open();
                        begin.ExecuteNonQuery();
                        app.Window.Click("btnSpider");
                        app.Window.Click("btnCancel");
                    }
                    Until(() => app.Window.Enabled("btnSpider"));
                    Assert.Equal("", app.Window.Text("txtUrls"));
                    Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tbl_Spider_Urls WHERE MapId = @p0", MapId(site.Root)));
                }
            }
        }
    }
}
