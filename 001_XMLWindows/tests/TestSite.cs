using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace XML_Windows.Tests
{
    /// <summary>
    /// A small web site that a test serves on 127.0.0.1 under a root of its own (a new map for each
    /// site): each page answers 200 with the body and content type the test sets, after an
    /// optional delay; unknown pages answer 404.
    /// </summary>
    sealed class TestSite : IDisposable
    {
        readonly HttpListener listener = new HttpListener();
        readonly Dictionary<string, Tuple<byte[], string>> pages = new Dictionary<string, Tuple<byte[], string>>();
        public readonly string Root;
        public int DelayMs;

        public TestSite()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Root = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/" + Guid.NewGuid().ToString("N") + "/";
            probe.Stop();
            listener.Prefixes.Add(Root);
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Add(string page, string html) { Add(page, Encoding.UTF8.GetBytes("<html><body>" + html + "</body></html>"), "text/html"); }

        public void Add(string page, byte[] body, string contentType)
        {
            lock (pages) pages[new Uri(Root + page).AbsolutePath] = Tuple.Create(body, contentType);
        }

        public void Remove(string page)
        {
            lock (pages) pages.Remove(new Uri(Root + page).AbsolutePath);
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); } catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Answer(ctx));
            }
        }

        void Answer(HttpListenerContext ctx)
        {
            Tuple<byte[], string> page;
            lock (pages) pages.TryGetValue(ctx.Request.Url.AbsolutePath, out page);
            Thread.Sleep(DelayMs);
            try
            {
                ctx.Response.StatusCode = page == null ? 404 : 200;
                ctx.Response.ContentType = page == null ? "text/html" : page.Item2;
                byte[] body = page == null ? Encoding.UTF8.GetBytes("not found") : page.Item1;
                ctx.Response.ContentLength64 = body.Length;
                ctx.Response.OutputStream.Write(body, 0, body.Length);
                ctx.Response.Close();
            }
            catch (Exception) { }
        }

        public void Dispose() { listener.Close(); }
    }
}
