// A small working replacement of the outside gateway services, for tests and examples: one HttpListener on
// 127.0.0.1 serves the CardConnect REST API under /cardconnect/rest, the Bolt terminal API under /bolt/api and the
// Fenrerix API under /fenrerix/api. State is kept in memory and every answer is computed from the requests.
// Run: Gateways.exe <port> [settings.json]; in-process: Server.Shared, or Server.Start(port) and Server.Stop().
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json;

namespace Gateways
{
    /// <summary>Merchants, credentials and terminals: the defaults below, or a JSON file of the same shape.</summary>
    public class Settings
    {
        public List<Merchant> Merchants = new List<Merchant> { new Merchant() };
        public string DeveloperId = "dev-1", UserId = "user-1", UserApiKey = "api-key-1";
        public List<Location> Locations = new List<Location> { new Location() };

        /// <summary>Reads the file; a missing file is first written with the defaults.</summary>
        public static Settings Load(string path)
        {
            var s = new Settings();
            if (path == null) return s;
            if (!File.Exists(path)) File.WriteAllText(path, JsonConvert.SerializeObject(s, Formatting.Indented));
            JsonConvert.PopulateObject(File.ReadAllText(path), s, new JsonSerializerSettings { ObjectCreationHandling = ObjectCreationHandling.Replace });
            return s;
        }
    }

    /// <summary>A CardConnect merchant (Basic User:Password); its Bolt terminals answer to BoltKey.</summary>
    public class Merchant
    {
        public string MerchId = "800000000001", User = "testuser", Password = "testpass", BoltKey = "bolt-key-1";
        public List<Terminal> Terminals = new List<Terminal> { new Terminal(), new Terminal { Id = "HSN-0002", Card = "4111111111111112" } };
    }

    /// <summary>A Fenrerix location with its terminals; a transaction over Limit fails (status 302).</summary>
    public class Location
    {
        public string Id = "loc-1", Name = "Main Location";
        public decimal Limit = 10000m;
        public List<Terminal> Terminals = new List<Terminal> { new Terminal { Id = "term-1", Title = "Front Counter" }, new Terminal { Id = "term-2", Title = "Back Office", Card = "4111111111111112" } };
    }

    /// <summary>A terminal (for Bolt, Id is the HSN). It "reads" Card, Expiry and Name; Input and Confirm are the customer's answers.</summary>
    public class Terminal
    {
        public string Id = "HSN-0001", Title = "Counter", Card = "4111111111111111", Expiry = "1230", Name = "PAT SAMPLE", Input = "12345";
        public bool Confirm = true;
        public int RequireSignature;
    }

    /// <summary>A request; Path holds the segments below the API's base path.</summary>
    public class Call
    {
        public string Method, Body;
        public string[] Path;
        public NameValueCollection Query, Headers;
    }

    /// <summary>An answer: status, body and extra headers.</summary>
    public class Reply
    {
        public int Status = 200;
        public string Body = "";
        public Dictionary<string, string> Headers = new Dictionary<string, string>();
        public static Reply Json(object o, int status = 200) => new Reply { Status = status, Body = JsonConvert.SerializeObject(o) };
    }

    public static class Server
    {
        static HttpListener listener;
        static readonly object gate = new object();
        static readonly (string Path, Func<Call, Reply> Api)[] apis =
        {
            ("/cardconnect/rest", CardConnectApi.Rest), ("/bolt/api", CardConnectApi.Bolt), ("/fenrerix/api", FenrerixApi.Handle)
        };

        static readonly Lazy<string> shared = new Lazy<string>(() => Start(FreePort()));

        public static Settings Settings { get; private set; } = new Settings();

        /// <summary>The root URL of one server per process, started with the defaults on a free port at first use.</summary>
        public static string Shared => shared.Value;

        /// <summary>Serves on http://127.0.0.1:port with fresh state (replacing a running server) and returns that root URL.</summary>
        public static string Start(int port, Settings settings = null)
        {
            Stop();
            Settings = settings ?? new Settings();
            CardConnectApi.Reset();
            FenrerixApi.Reset();
            var l = listener = new HttpListener();
            l.Prefixes.Add($"http://127.0.0.1:{port}/");
            l.Start();
            new Thread(() => Loop(l)) { IsBackground = true }.Start();
            return $"http://127.0.0.1:{port}";
        }

        public static void Stop()
        {
            listener?.Close();
            listener = null;
        }

        /// <summary>A loopback port that is free now.</summary>
        public static int FreePort()
        {
            var t = new TcpListener(IPAddress.Loopback, 0);
            t.Start();
            var port = ((IPEndPoint)t.LocalEndpoint).Port;
            t.Stop();
            return port;
        }

        static void Loop(HttpListener l)
        {
            while (l.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = l.GetContext(); } catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(ctx));
            }
        }

        static void Serve(HttpListenerContext ctx)
        {
            Reply reply;
            try
            {
                var rq = ctx.Request;
                var path = rq.RawUrl.Split('?')[0];
                var call = new Call { Method = rq.HttpMethod, Query = rq.QueryString, Headers = rq.Headers, Body = new StreamReader(rq.InputStream).ReadToEnd() };
                var api = apis.FirstOrDefault(a => path.StartsWith(a.Path + "/") || path == a.Path);
                call.Path = api.Api == null ? null : path.Substring(api.Path.Length).Trim('/').Split('/');
                lock (gate) reply = api.Api == null ? Reply.Json(new { errorCode = 404, errorMessage = "No such service: " + path }, 404) : api.Api(call);
            }
            catch (JsonException ex)
            {
                reply = Reply.Json(new { errorCode = 400, errorMessage = ex.Message }, 400);
            }
            catch (Exception ex)
            {
                reply = Reply.Json(new { errorCode = 500, errorMessage = ex.Message }, 500);
            }
            try
            {
                var resp = ctx.Response;
                resp.StatusCode = reply.Status;
                foreach (var h in reply.Headers) resp.AddHeader(h.Key, h.Value);
                var bytes = Encoding.UTF8.GetBytes(reply.Body);
                resp.ContentType = reply.Body.StartsWith("{") || reply.Body.StartsWith("[") ? "application/json" : "text/plain";
                resp.ContentLength64 = bytes.Length;
                resp.OutputStream.Write(bytes, 0, bytes.Length);
                resp.Close();
            }
            catch (Exception) { /* the caller went away */ }
        }

        static void Main(string[] args)
        {
            if (args.Length < 1 || !int.TryParse(args[0], out var port))
            {
                Console.WriteLine("usage: Gateways.exe <port> [settings.json]   (a missing settings file is written with the defaults)");
                return;
            }
            var s = Settings.Load(args.Length > 1 ? args[1] : null);
            var url = Start(port, s);
            Console.WriteLine($"CardConnect {url}/cardconnect/rest   Bolt {url}/bolt/api   Fenrerix {url}/fenrerix/api   Stop with Ctrl+C.");
            Console.WriteLine(JsonConvert.SerializeObject(s, Formatting.Indented));
            Thread.Sleep(Timeout.Infinite);
        }
    }

    /// <summary>Card rules shared by the three APIs.</summary>
    public static class Cards
    {
        /// <summary>The decline rule: a card number must be 13 to 19 digits and pass the Luhn check.</summary>
        public static bool Valid(string card)
        {
            if (card == null || card.Length < 13 || card.Length > 19 || !card.All(char.IsDigit)) return false;
            int sum = 0;
            for (int i = 0; i < card.Length; i++)
            {
                int d = card[card.Length - 1 - i] - '0';
                if (i % 2 == 1 && (d *= 2) > 9) d -= 9;
                sum += d;
            }
            return sum % 10 == 0;
        }

        /// <summary>The ACH rule: a routing number must be 9 digits with the 3-7-1 check sum.</summary>
        public static bool ValidAba(string aba) => aba != null && aba.Length == 9 && aba.All(char.IsDigit)
            && Enumerable.Range(0, 9).Sum(i => (aba[i] - '0') * new[] { 3, 7, 1 }[i % 3]) % 10 == 0;

        /// <summary>A 16-digit token: "9", the first digit, ten digits derived from the number, the last four.</summary>
        public static string Token(string account)
        {
            var a = (account ?? "").PadLeft(4, '0');
            return "9" + a[0] + Hash(a, 10000000000L).ToString("D10") + a.Substring(a.Length - 4);
        }

        /// <summary>Six digits derived from a text (authorization codes).</summary>
        public static string Code(string s) => Hash(s, 1000000).ToString("D6");

        static long Hash(string s, long mod)
        {
            long h = 7;
            foreach (var c in s) h = (h * 31 + c) % mod;
            return h;
        }

        public static string Brand(string card) => card.StartsWith("4") ? "visa" : card.StartsWith("34") || card.StartsWith("37") ? "amex"
            : card.StartsWith("5") || card.StartsWith("2") ? "mc" : card.StartsWith("6") ? "disc" : "other";
    }
}
