<%@ Page Language="C#" %>
<%@ Import Namespace="System.Collections.Generic" %>
<%@ Import Namespace="System.Globalization" %>
<%@ Import Namespace="System.Linq" %>
<%@ Import Namespace="System.Net" %>
<%@ Import Namespace="System.Text" %>
<%@ Import Namespace="Newtonsoft.Json" %>
<%@ Import Namespace="Fenrerix.Wrappers.MiteNo" %>
<%@ Import Namespace="Fenrerix.Wrappers.MiteNo.Objects" %>
<script runat="server">
    // Token page of the Fenrerix plug-in. Opened by FenrerixConnect/HostedFormProcessor (profile forms: store the
    // card in an account vault of the contact ContactID, or update the vault PaymentProfileID, then back to
    // "callback") and by FenrerixConnect/HostedPaymentFormProcessor (payment form, known by its TranUID: charge
    // the card with order_num = TranUID, then post to "clcallback" what HostedPaymentFormResponseParser reads).
    static readonly string[] Typed = { "card", "aba", "ExpMo", "ExpYr", "go" };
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

    static string Error(Client fx)
    {
        return fx.LastErrors != null && fx.LastErrors.Count > 0 ? string.Join(" ", fx.LastErrors.SelectMany(x => x.Value)) : fx.LastErrorMessage;
    }

    void Submit()
    {
        var fx = new Client { URL = P("apiurl"), DeveloperID = P("DeveloperID"), UserID = P("UserID"), UserApiKey = P("UserApiKey"), LocationID = P("LocationID") };
        bool ach = Yes("isACH");
        string account = P("card").Replace(" ", ""), aba = P("aba"), contact = P("ContactID") == "" ? null : P("ContactID");
        string year = P("ExpYr"), expiry = P("ExpMo").PadLeft(2, '0') + (year.Length > 2 ? year.Substring(year.Length - 2) : year);
        string holder = P("name").Split('~').Last();

        if (!Payment)
        {
            string id = P("PaymentProfileID");
            if (!Yes("edit"))
            {
                var vault = fx.CreateVaultCC(holder, ach ? "ach" : "cc", fx.LocationID, account, expiry, contact, ach ? aba : null);
                if (vault == null) { Message = Error(fx); return; }
                id = vault.id;
            }
            if ((Yes("edit") || P("address") != "") && fx.UpdateVaultCC(id, expiry, P("address"), P("city"), P("region"), P("postal")) == null)
            {
                Message = Error(fx);
                return;
            }
            Saved = id;
            return;
        }

        decimal amount;
        if (!decimal.TryParse(P("Amount"), NumberStyles.Number, CultureInfo.InvariantCulture, out amount)) amount = decimal.Parse(P("Amount"));
        string order = Guid.Parse(P("TranUID")).ToString("N");
        Transaction t;
        if (ach)
            t = fx.RunACHSale(fx.LocationID, amount, aba, account, holder, order);
        else
        {
            var sale = new Transaction { payment_method = "cc", account_number = account, exp_date = expiry, transaction_amount = amount, location_id = fx.LocationID, order_num = order, contact_id = contact };
            t = P("Type") == "AuthorizeOnly" ? fx.RunAuthorize(sale) : fx.RunSale(sale);
        }
        if (t == null) { Message = Error(fx); return; }
        if (t.status_id / 100 != 1) { Message = t.response_message ?? t.verbiage; return; }
        var answer = new Dictionary<string, string>
        {
            { "Token", string.Join("|", t.payment_method ?? (ach ? "ach" : "cc"), P("ContactID"), t.account_vault_id ?? "", t.id) },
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
<% } else { bool ach = Yes("isACH"), edit = Yes("edit") && !Payment; %>
    <form method="post" action="<%: Request.Path %>">
        <h3><%: Payment ? "Charge " + P("Amount") + " " + P("Currency") : edit ? "Edit payment" : "Add payment" %> <%: P("name").Split('~').Last() %></h3>
        <p id="message" style="color:red"><%: Message %></p>
        <% foreach (var k in Carried()) { %><input type="hidden" name="<%: k %>" value="<%: P(k) %>" />
        <% } %>
        <% if (edit) { %><p><%: ach ? "Account" : "Card" %> <%: P("MaskedCard") %></p><% } else { %>
        <p><%: ach ? "Account number" : "Card number" %> <input name="card" autocomplete="off" /></p>
        <% if (ach) { %><p>Routing number <input name="aba" /></p><% } } %>
        <p>Expiry (MM / YYYY) <input name="ExpMo" size="2" value="<%: P("ExpMo") %>" /> / <input name="ExpYr" size="4" value="<%: P("ExpYr") %>" /></p>
        <p><button name="go" value="1">Submit</button></p>
    </form>
<% } %>
</body>
</html>
