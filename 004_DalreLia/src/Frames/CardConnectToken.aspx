<%@ Page Language="C#" %>
<%@ Import Namespace="System.Collections.Generic" %>
<%@ Import Namespace="System.Globalization" %>
<%@ Import Namespace="System.Net" %>
<%@ Import Namespace="System.Text" %>
<%@ Import Namespace="Newtonsoft.Json" %>
<%@ Import Namespace="IxdeVo.Wrappers.CardConnectApi.CardConnect" %>
<script runat="server">
    // Token page of the CardConnect plug-in. Opened by V2/HostedFormProcessor (profile forms: register or update
    // the card in the customer's gateway profile, then back to "callback") and by V2/HostedPaymentFormProcessor
    // (payment form, known by its TranUID: charge the card, then post to "clcallback" what
    // V2/HostedPaymentFormResponseParser reads). The form's Token is Base64(user:password) of the gateway.
    static readonly string[] Typed = { "card", "aba", "ExpMo", "ExpYr", "cvv", "go" };
    string Message = "", Result, Saved;

    string P(string key) { return Request.Form[key] ?? Request.QueryString[key] ?? ""; }
    bool Yes(string key) { return P(key).Equals("true", StringComparison.OrdinalIgnoreCase); }
    bool Payment { get { return P("TranUID") != ""; } }

    void Page_Load(object sender, EventArgs e)
    {
        if (P("go") == "") return;
        try { Submit(); }
        catch (Exception ex) { Message = ex.Message; }
        if (Saved != null && P("callback") != "") Response.Redirect(P("callback"), false);
    }

    void Submit()
    {
        var login = Encoding.Default.GetString(Convert.FromBase64String(P("token"))).Split(new[] { ':' }, 2);
        ServicePointManager.DefaultConnectionLimit = 1000; // the CardConnect client keeps its last response (connection) open until its next request
        var cc = new CardConnect(P("apiurl")) { MerchantId = P("merchid"), UserName = login[0], Password = login.Length > 1 ? login[1] : "" };
        string account = P("card").Replace(" ", ""), aba = Yes("isACH") ? P("aba") : null, cvv = P("cvv");
        string year = P("ExpYr"), expiry = P("ExpMo").PadLeft(2, '0') + (year.Length > 2 ? year.Substring(year.Length - 2) : year);
        bool edit = Yes("edit");
        if (edit && account == "") account = P("MaskedCard"); // keeps the stored card (its token)
        var card = new Dictionary<string, string> { { "account", account }, { "expiry", expiry }, { "name", P("name") } };
        foreach (var k in new[] { "email", "address", "city", "region", "postal", "country" })
            if (P(k) != "") card[k] = P(k);
        if (aba != null) card["bankaba"] = aba;
        var extra = new Dictionary<string, string> { { "name", P("name") } };
        if (cvv != "") extra["cvv2"] = cvv;
        if (P("postal") != "") extra["postal"] = P("postal");

        if (!Payment && Yes("verify"))
        {
            var check = cc.Authorize(account, aba, expiry, "0", "", extra);
            if (check.respstat != "A") { Message = check.resptext; return; }
        }
        var ids = P("PaymentProfileID").Split('~');
        var saved = cc.Profile(P("profile"), edit && !Payment ? ids[ids.Length - 1] : "", card);
        if (saved == null || saved.respstat != "A") { Message = saved == null ? cc.Error : saved.resptext; return; }
        if (!Payment) { Saved = saved.profileid + "~" + saved.acctid; return; }

        decimal amount;
        if (!decimal.TryParse(P("Amount"), NumberStyles.Number, CultureInfo.InvariantCulture, out amount)) amount = decimal.Parse(P("Amount"));
        extra["profile"] = saved.profileid + "/" + saved.acctid;
        extra["orderid"] = P("TranUID");
        extra["capture"] = P("Type") == "AuthorizeOnly" ? "N" : "Y";
        var charge = cc.Authorize(account, aba, expiry, amount.ToString("0.00", CultureInfo.InvariantCulture), P("Currency"), extra);
        if (charge.respstat != "A") { Message = charge.resptext; return; }
        var answer = new Dictionary<string, string>
        {
            { "Token", string.Join("-", charge.token ?? "x", saved.profileid, saved.acctid, charge.retref) },
            { "Type", P("Type") }, { "Amount", P("Amount") }, { "DocType", P("DocType") }, { "DocRefNbr", P("DocRefNbr") }, { "TranUID", P("TranUID") }
        };
        Result = HttpServerUtility.UrlTokenEncode(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer)));
        var ok = Encoding.UTF8.GetString(Convert.FromBase64String(P("mobileOK")));
        if (ok != "")
            try { new WebClient().DownloadString(ok); } catch (WebException) { } // the browser still posts to clcallback
    }

    IEnumerable<string> Carried()
    {
        var seen = new HashSet<string>(Typed, StringComparer.OrdinalIgnoreCase);
        foreach (var keys in new[] { Request.QueryString.AllKeys, Request.Form.AllKeys })
            foreach (var k in keys)
                if (k != null && seen.Add(k)) yield return k;
    }
</script>
<!DOCTYPE html>
<html>
<head><title>Card</title></head>
<body>
<% if (Result != null) { %>
    <form method="post" action="<%: P("clcallback") %>">
        <input type="hidden" name="response" value="<%: Result %>" />
        <p>Approved. <button>Continue</button></p>
    </form>
    <script>document.forms[0].submit();</script>
<% } else if (Saved != null) { %>
    <p id="saved">Saved <%: Saved %></p>
<% } else { bool ach = Yes("isACH"); %>
    <form method="post" action="<%: Request.Path %>">
        <h3><%: Payment ? "Charge " + P("Amount") + " " + P("Currency") : Yes("edit") ? "Edit payment" : "Add payment" %> <%: P("name") %></h3>
        <p id="message" style="color:red"><%: Message %></p>
        <% foreach (var k in Carried()) { %><input type="hidden" name="<%: k %>" value="<%: P(k) %>" />
        <% } %>
        <p><%: ach ? "Account number" : "Card number" %> <input name="card" autocomplete="off" placeholder="<%: P("MaskedCard") %>" /></p>
        <% if (ach) { %><p>Routing number <input name="aba" /></p><% } %>
        <p>Expiry (MM / YYYY) <input name="ExpMo" size="2" value="<%: P("ExpMo") %>" /> / <input name="ExpYr" size="4" value="<%: P("ExpYr") %>" /></p>
        <% if (!ach) { %><p>CVV <input name="cvv" size="4" autocomplete="off" /></p><% } %>
        <p><button name="go" value="1">Submit</button></p>
    </form>
<% } %>
</body>
</html>
