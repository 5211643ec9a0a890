/*
 * Runs the repository's token pages on a free local port for one test class. The constructor
 * starts the serve script under bash and waits until a page answers. Post sends fields with
 * WebClient, the static helpers pull values out of the returned HTML, and Dispose stops the
 * server.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Collections.Specialized;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace CSharpTests
{
    /// <summary>The token pages (004_DalreLia/src/Frames) served by 004_DalreLia/serve/serve.sh on 127.0.0.1 for a test class.</summary>
    public sealed class TokenPages : IDisposable
    {
        readonly Process server;
        public readonly string Root;

        public TokenPages()
        {
            var repo = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(repo.FullName, "DalreLia.slnx"))) repo = repo.Parent;
            int port = Gateways.Server.FreePort();
            Root = "http://127.0.0.1:" + port;
            server = Process.Start(new ProcessStartInfo("bash", $"004_DalreLia/serve/serve.sh {port}") { WorkingDirectory = repo.FullName, UseShellExecute = false });
            // Polls every 500 ms. Retries continue only while i is below 120 and the server is
            // alive, so after 121 tries, or once the server has exited, the WebException escapes.
            for (int i = 0; ; i++)
                try { new WebClient().DownloadString(Url("CardConnectToken.aspx")); return; }
                catch (WebException) when (i < 120 && !server.HasExited) { Thread.Sleep(500); }
        }

        public string Url(string page) => Root + "/Frames/" + page;

        /// <summary>Posts the form's parameters and token with what the user typed; returns the page.</summary>
        public string Post(string url, IDictionary<string, string> form, string token, params (string, string)[] typed)
        {
            // The indexer overwrites earlier keys, so a typed field such as Amount replaces a form
            // parameter of the same name.
            var fields = new NameValueCollection { { "token", token }, { "go", "1" } };
            foreach (var p in form.Concat(typed.Select(t => new KeyValuePair<string, string>(t.Item1, t.Item2))))
                fields[p.Key] = p.Value;
            using (var web = new WebClient())
                return Encoding.UTF8.GetString(web.UploadValues(url, fields));
        }

        /// <summary>What the page posts back to clcallback, or null.</summary>
        public static string Response(string page) => Regex.Match(page, "name=\"response\" value=\"([^\"]*)\"") is var m && m.Success ? m.Groups[1].Value : null;

        /// <summary>
        /// Returns an empty string when no message element is found.
        /// </summary>
        public static string Message(string page) => WebUtility.HtmlDecode(Regex.Match(page, "id=\"message\"[^>]*>([^<]*)<").Groups[1].Value);

        public void Dispose()
        {
            if (!server.HasExited) server.Kill();
            server.Dispose();
        }
    }
}
