// Serves an ASP.NET Web Forms folder with Mono's System.Web on 127.0.0.1, for the token pages of
// 004_DalreLia/src/Frames. It stands where xsp4 would: Debian 12's mono-xsp4 4.2 stops at start on mono 6.8
// (TypeLoadException: its TLS types are gone from Mono.Security).
// Usage: mono FramesHost.exe <address> <port> <root>   (FramesHost.exe must lie in <root>/bin)
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Web;
using System.Web.Hosting;

/// <summary>
/// Returned from a MarshalByRefObject across application domains, so it must be serializable to
/// travel by value.
/// </summary>
[Serializable]
public class Answer
{
    public int Status;
    public List<string[]> Headers = new List<string[]>();
    public byte[] Body;
}

/// <summary>Lives in the ASP.NET application domain and runs one request there.</summary>
public class FramesApp : MarshalByRefObject
{
    /// <summary>
    /// A null lease means the proxy never expires, so the host can keep using the same instance
    /// between requests.
    /// </summary>
    public override object InitializeLifetimeService() { return null; }

    public Answer Run(string verb, string path, string query, string[][] headers, byte[] body, string remote)
    {
        // The leading slash is dropped because Request adds it back, e.g. "/a/b.aspx" becomes page
        // "a/b.aspx" and GetUriPath gives "/a/b.aspx" again.
        var req = new Request(path.TrimStart('/'), query, verb, headers, body, remote);
        HttpRuntime.ProcessRequest(req);
        // ProcessRequest can return before the page finishes, so the wait for EndOfRequest is what
        // guarantees Output holds the whole body.
        req.Done.WaitOne();
        req.Answer.Body = req.Output.ToArray();
        return req.Answer;
    }

    /// <summary>
    /// The base writer is TextWriter.Null because all response bytes are captured by the overrides
    /// into Output.
    /// </summary>
    class Request : SimpleWorkerRequest
    {
        readonly string page, query, verb, remote;
        readonly string[][] headers;
        readonly byte[] body;
        public readonly Answer Answer = new Answer { Status = 200 };
        public readonly MemoryStream Output = new MemoryStream();
        public readonly System.Threading.ManualResetEvent Done = new System.Threading.ManualResetEvent(false);

        public Request(string page, string query, string verb, string[][] headers, byte[] body, string remote)
            : base(page, query, TextWriter.Null)
        {
            this.page = page; this.query = query; this.verb = verb; this.headers = headers; this.body = body; this.remote = remote;
        }

        public override string GetHttpVerbName() { return verb; }
        public override string GetUriPath() { return "/" + page; }
        public override string GetFilePath() { return "/" + page; }
        public override string GetPathInfo() { return ""; }
        /// <summary>
        /// With page "a.aspx" and query "x=1" this gives "/a.aspx?x=1"; an empty query adds no '?'.
        /// </summary>
        public override string GetRawUrl() { return "/" + page + (query == "" ? "" : "?" + query); }
        public override string GetFilePathTranslated() { return Path.Combine(HttpRuntime.AppDomainAppPath, page); }
        public override string GetRemoteAddress() { return remote; }
        public override string GetLocalAddress() { return "127.0.0.1"; }
        public override string GetKnownRequestHeader(int index) { return Header(GetKnownRequestHeaderName(index)); }
        public override string GetUnknownRequestHeader(string name) { return Header(name); }
        public override string[][] GetUnknownRequestHeaders() { return headers; }
        public override byte[] GetPreloadedEntityBody() { return body; }
        public override bool IsEntireEntityBodyIsPreloaded() { return true; }
        /// <summary>
        /// Only the code is kept; the description text is dropped.
        /// </summary>
        public override void SendStatus(int statusCode, string statusDescription) { Answer.Status = statusCode; }
        /// <summary>
        /// Headers are collected in the order ASP.NET sends them, and duplicates are kept.
        /// </summary>
        public override void SendKnownResponseHeader(int index, string value) { Answer.Headers.Add(new[] { GetKnownResponseHeaderName(index), value }); }
        public override void SendUnknownResponseHeader(string name, string value) { Answer.Headers.Add(new[] { name, value }); }
        public override void SendResponseFromMemory(byte[] data, int length) { Output.Write(data, 0, length); }
        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var f = File.OpenRead(filename)) { f.Seek(offset, SeekOrigin.Begin); var b = new byte[length]; f.Read(b, 0, b.Length); Output.Write(b, 0, b.Length); }
        }
        public override void EndOfRequest() { Done.Set(); }

        /// <summary>
        /// Linear, case-insensitive scan where the first match wins; null is returned when the
        /// header is absent.
        /// </summary>
        string Header(string name)
        {
            foreach (var h in headers)
                if (string.Equals(h[0], name, StringComparison.OrdinalIgnoreCase)) return h[1];
            return null;
        }
    }
}

public static class FramesHost
{
    static string root;
    static FramesApp app;

    // ASP.NET unloads its application domain when bin/ or the configuration changes; a new one is made then.
    static FramesApp App(FramesApp unloaded)
    {
        // The lock lets only one thread replace the domain. If threads A and B both saw app X
        // fail, A creates Y and B then finds app is Y rather than X and reuses it. App(null) at
        // start creates the first domain because app is still null.
        lock (typeof(FramesHost))
            return app = app == unloaded ? (FramesApp)ApplicationHost.CreateApplicationHost(typeof(FramesApp), "/", root) : app;
    }

    public static void Main(string[] args)
    {
        // Made absolute because CreateApplicationHost takes a physical directory.
        root = Path.GetFullPath(args[2]);
        App(null);
        var listener = new HttpListener();
        listener.Prefixes.Add("http://" + args[0] + ":" + args[1] + "/");
        listener.Start();
        Console.WriteLine("Serving " + root + " on http://" + args[0] + ":" + args[1] + "/");
        while (true)
        {
            var ctx = listener.GetContext();
            // Each request goes to the thread pool so the accept loop is never blocked and
            // requests run concurrently.
            System.Threading.ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
        }
    }

    static void Serve(HttpListenerContext ctx)
    {
        try
        {
            var rq = ctx.Request;
            var headers = new List<string[]>();
            foreach (string name in rq.Headers) headers.Add(new[] { name, rq.Headers[name] });
            var body = new MemoryStream();
            // The whole body is buffered, because Run takes it as one preloaded array.
            rq.InputStream.CopyTo(body);
            Func<FramesApp, Answer> run = a => a.Run(rq.HttpMethod, rq.Url.AbsolutePath, rq.Url.Query.TrimStart('?'), headers.ToArray(), body.ToArray(), rq.RemoteEndPoint.Address.ToString());
            // The instance is captured before the call, so the retry tells App exactly which
            // domain failed.
            var current = app;
            Answer answer;
            try { answer = run(current); }
            catch (AppDomainUnloadedException) { answer = run(App(current)); }
            ctx.Response.StatusCode = answer.Status;
            foreach (var h in answer.Headers)
                if (!string.Equals(h[0], "Content-Length", StringComparison.OrdinalIgnoreCase) && !string.Equals(h[0], "Transfer-Encoding", StringComparison.OrdinalIgnoreCase))
                    if (h[0] == "Location") ctx.Response.RedirectLocation = h[1];
                    else ctx.Response.Headers.Set(h[0], h[1]);
            ctx.Response.OutputStream.Write(answer.Body, 0, answer.Body.Length);
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex.Message);
            try { ctx.Response.StatusCode = 500; } catch (InvalidOperationException) { } // headers already sent
        }
        try { ctx.Response.Close(); } catch (Exception) { } // the client has gone
    }
}
