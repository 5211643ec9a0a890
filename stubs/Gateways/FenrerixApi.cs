// A small working replacement of the outside gateway services, for tests and examples: the Fenrerix API
// (/fenrerix/api/v2/...). Locations (seeded from the settings), account vaults, contacts, transactions, router
// (terminal) transactions and quick invoices are kept in memory as JSON records; location infos and device terms
// are read from the configured terminals. A refused request answers {"errors":{field:[message]}}; deletes answer
// 204. status_id and type_id follow 001's Constant/Enums.cs.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Gateways
{
    public static class FenrerixApi
    {
        // Enums.StatusID and Enums.TypeID of 001.
        const int ApprovedSale = 101, AuthOnlySale = 102, Refunded = 111, Pending = 131, Settled = 134, Voided = 201, Declined = 301, Failed = 302;

        class Refusal : Exception
        {
            public readonly string Field;
            public readonly int Status;
            public Refusal(string field, string message, int status = 422) : base(message) => (Field, Status) = (field, status);
        }

        // The account fields that a vault or a transaction takes over from its source.
        static readonly string[] accountFields = { "payment_method", "location_id", "contact_id", "account_type", "first_six", "last_four", "exp_date", "account_holder_name", "_card", "_routing" };

        static readonly Dictionary<string, Dictionary<string, JObject>> db = new Dictionary<string, Dictionary<string, JObject>>();
        static readonly long started = Now();

        internal static void Reset()
        {
            db.Clear();
            foreach (var c in new[] { "locations", "accountvaults", "contacts", "transactions", "quickinvoices" }) db[c] = new Dictionary<string, JObject>();
            foreach (var l in Server.Settings.Locations) db["locations"][l.Id] = new JObject { ["id"] = l.Id, ["name"] = l.Name, ["created_ts"] = started };
        }

        /// <summary>/v2/{collection}[/{id}[/files[/{fileId}]]], with the settings' developer-id, user-id and user-api-key headers.</summary>
        public static Reply Handle(Call c)
        {
            try
            {
                var s = Server.Settings;
                if (c.Headers["developer-id"] != s.DeveloperId) throw new Refusal("developer-id", "Invalid developer id.", 401);
                if (c.Headers["user-id"] != s.UserId || c.Headers["user-api-key"] != s.UserApiKey) throw new Refusal("user-api-key", "Invalid user id or user api key.", 401);
                var p = c.Path;
                var noEndpoint = new Refusal("url", "No such endpoint.", 404);
                if (p[0] != "v2" || p.Length < 2) throw noEndpoint;
                var coll = p[1];
                var one = coll.TrimEnd('s');
                var id = p.ElementAtOrDefault(2);
                var body = string.IsNullOrWhiteSpace(c.Body) ? null : JToken.Parse(c.Body);
                JObject Rec() => (body as JObject)?[one] as JObject ?? throw new Refusal(one, $"The body must hold a {one} object.", 400);
                var files = p.ElementAtOrDefault(3) == "files";
                switch (c.Method + " " + coll)
                {
                    case "GET locationinfos":
                        return List(coll, db["locations"].Values.Select(LocationInfo));
                    case "GET deviceterms":
                        var terms = s.Locations.SelectMany(l => l.Terminals.Select(t => new JObject
                        {
                            ["id"] = t.Id, ["location_id"] = l.Id, ["terminal_id"] = t.Id, ["require_signature"] = t.RequireSignature, ["created_ts"] = started, ["created_user_id"] = s.UserId
                        })).ToList();
                        return id == null ? List(coll, Filter(terms, c.Query)) : One(one, terms.FirstOrDefault(t => (string)t["id"] == id) ?? throw NotFound(id));
                    case "POST transactions":
                        return One(one, Charge(Rec(), null), 201);
                    case "PUT transactions":
                        return One(one, Act(Find(coll, id ?? (string)Rec()["id"]), Rec()));
                    case "POST routertransactions":
                        return One(one, Router(Rec()), 201);
                    case "POST accountvaults":
                        return One(one, Save(coll, Vault(Rec())), 201);
                    case "POST contacts":
                        return One(one, Save(coll, Check(Merge(New(), Rec()), "location_id", "last_name")), 201);
                    case "POST locations":
                        return One(one, Save(coll, Check(Merge(New(), Rec()), "name")), 201);
                    case "POST quickinvoices" when files:
                        var invoice = Find(coll, id);
                        var size = Convert.FromBase64String((string)body).Length;
                        var file = new JObject { ["id"] = NewId(), ["quickinvoice_id"] = id, ["size"] = size, ["created_ts"] = Now() };
                        ((JObject)(invoice["_files"] ?? (invoice["_files"] = new JObject())))[(string)file["id"]] = file;
                        return One("file", file, 201);
                    case "POST quickinvoices":
                        return One(one, Save(coll, Invoice(Merge(New(), Rec()))), 201);
                    case "DELETE quickinvoices" when files:
                        if ((Find(coll, id)["_files"] as JObject)?.Remove(p.ElementAtOrDefault(4) ?? "") != true) throw NotFound(p.ElementAtOrDefault(4));
                        return new Reply { Status = 204 };
                }
                if (!db.ContainsKey(coll) || coll == "transactions" && c.Method != "GET") throw noEndpoint;
                switch (c.Method)
                {
                    case "GET":
                        return id == null ? List(coll, Filter(db[coll].Values, c.Query)) : One(one, Find(coll, id));
                    case "PUT":
                        // The changes go to a copy, which replaces the record once it is found valid.
                        var rec = Merge((JObject)Find(coll, id ?? (string)Rec()["id"]).DeepClone(), Rec());
                        if (coll == "accountvaults")
                            Account(rec, (string)rec["payment_method"], (string)Rec()["account_number"] ?? (string)rec["_card"], (string)rec["exp_date"], (string)Rec()["routing"] ?? (string)rec["_routing"]);
                        return One(one, Save(coll, coll == "quickinvoices" ? Invoice(rec) : rec));
                    case "DELETE":
                        db[coll].Remove((string)Find(coll, id)["id"]);
                        return new Reply { Status = 204 };
                }
                throw noEndpoint;
            }
            catch (Refusal r)
            {
                return Reply.Json(new JObject { ["errors"] = new JObject { [r.Field] = new JArray(r.Message) } }, r.Status);
            }
            catch (Exception ex) when (ex is FormatException || ex is Newtonsoft.Json.JsonException)
            {
                return Reply.Json(new JObject { ["errors"] = new JObject { ["body"] = new JArray(ex.Message) } }, 400);
            }
        }

        /// <summary>
        /// A new transaction: cc sale, authonly, refund; ach debit, credit, refund. The account is keyed
        /// (account_number, exp_date / routing), a vault, the earlier transaction of a refund, or a terminal's card.
        /// Declined (301) when the card fails Cards.Valid or is past its expiry month, or the routing number fails
        /// Cards.ValidAba; failed (302) when the amount is over the location's Limit.
        /// </summary>
        static JObject Charge(JObject t, Terminal term)
        {
            var action = (string)t["action"];
            var amount = (decimal?)t["transaction_amount"] ?? 0;
            if (amount <= 0) throw new Refusal("transaction_amount", "The transaction amount must be greater than 0.");
            var prev = t["previous_transaction_id"] == null ? null : Find("transactions", (string)t["previous_transaction_id"], "previous_transaction_id");
            var vault = t["account_vault_id"] == null ? null : Find("accountvaults", (string)t["account_vault_id"], "account_vault_id");
            var src = prev ?? vault;
            var pm = (string)t["payment_method"] ?? (string)src?["payment_method"];
            var actions = pm == "cc" ? new[] { "sale", "authonly", "refund" } : pm == "ach" ? new[] { "debit", "credit", "refund" } : null;
            if (actions == null) throw new Refusal("payment_method", "The payment method must be cc or ach.");
            if (!actions.Contains(action)) throw new Refusal("action", "The action must be one of: " + string.Join(", ", actions) + ".");
            var rec = Merge(New(), t);
            foreach (var k in accountFields) rec[k] = rec[k] ?? src?[k];
            Check(rec, "location_id", "contact_id");
            if (term != null) Account(rec, "cc", term.Card, term.Expiry, null)["account_holder_name"] = term.Name;
            else if (src == null) Account(rec, pm, (string)t["account_number"], (string)t["exp_date"], (string)t["routing"]);
            var left = prev == null ? 0 : (decimal)prev["transaction_amount"] - ((decimal?)prev["_refunded"] ?? 0);
            if (prev != null && (action != "refund" || !new[] { ApprovedSale, Pending, Settled }.Contains((int)prev["status_id"])))
                throw new Refusal("previous_transaction_id", "Only an approved sale can be refunded.");
            if (prev != null && amount > left) throw new Refusal("transaction_amount", $"At most {left.ToString(CultureInfo.InvariantCulture)} can be refunded.");
            var mmyy = (string)rec["exp_date"];
            var expired = pm == "cc" && !(DateTime.TryParseExact(mmyy?.Length == 4 ? mmyy.Insert(2, "20") : null, "MMyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var exp)
                && exp.AddMonths(1) > DateTime.Today);
            // The approval is worked out here from the card's Luhn check and expiry month, or the
            // routing number's check sum, together with the location limit; a real payment gateway
            // gets its approval or decline from the card network or bank, so a number that passes
            // these checks is approved in this stub whatever account it names.
            var ok = pm == "cc" ? Cards.Valid((string)rec["_card"]) && !expired : Cards.ValidAba((string)rec["_routing"]);
            var limit = (Server.Settings.Locations.FirstOrDefault(l => l.Id == (string)rec["location_id"]) ?? new Location()).Limit;
            var failed = ok && amount > limit;
            rec["account_vault_id"] = vault?["id"];
            rec["is_accountvault"] = vault != null;
            rec["auth_amount"] = amount;
            rec["type_id"] = action == "refund" ? 30 : action == "credit" ? 40 : action == "debit" ? 50 : 20;
            rec["status_id"] = !ok ? Declined : failed ? Failed : pm == "ach" ? Pending : action == "sale" ? ApprovedSale : action == "authonly" ? AuthOnlySale : Refunded;
            rec["verbiage"] = !ok ? "DECLINE" : failed ? "FAILED" : pm == "ach" ? "PENDING" : "APPROVAL";
            rec["response_message"] = failed ? "Failed: the amount is over the location's limit of " + limit.ToString("0.00", CultureInfo.InvariantCulture) + "."
                : ok ? "Approved" : pm == "ach" ? "Declined: the routing number is not valid." : expired ? "Declined: the card is expired." : "Declined: the card number is not valid.";
            ok &= !failed;
            rec["auth_code"] = ok ? Cards.Code((string)rec["id"]) : null;
            rec["cvv_response"] = pm == "cc" ? "P" : null;
            rec["entry_mode_id"] = term != null ? "C" : "K";
            if (ok && prev != null) prev["_refunded"] = amount + ((decimal?)prev["_refunded"] ?? 0);
            return Save("transactions", rec);
        }

        /// <summary>PUT on a transaction: authcomplete, authincrement, partialreversal or void.</summary>
        static JObject Act(JObject rec, JObject t)
        {
            var status = (int)rec["status_id"];
            var amount = (decimal?)t["transaction_amount"];
            var total = (decimal)rec["transaction_amount"];
            var action = (string)t["action"];
            if (action == "void")
            {
                if (!new[] { ApprovedSale, AuthOnlySale, Refunded, Pending }.Contains(status)) throw new Refusal("action", "The transaction can not be voided.");
                rec["status_id"] = Voided;
                rec["void_date"] = DateTime.Now.ToString("yyyy-MM-dd");
                if (rec["previous_transaction_id"] != null && db["transactions"].TryGetValue((string)rec["previous_transaction_id"], out var prev))
                    prev["_refunded"] = (decimal)prev["_refunded"] - total;
            }
            else
            {
                if (!new[] { "authcomplete", "authincrement", "partialreversal" }.Contains(action))
                    throw new Refusal("action", "The action must be authcomplete, authincrement, partialreversal or void.");
                if (status != AuthOnlySale && (action != "partialreversal" || status != ApprovedSale)) throw new Refusal("action", $"A transaction in status {status} can not take {action}.");
                var max = action == "authcomplete" ? (decimal)rec["auth_amount"] : action == "partialreversal" ? total : decimal.MaxValue;
                if (action != "authcomplete" && amount == null || amount <= 0 || amount > max || action == "partialreversal" && amount == max)
                    throw new Refusal("transaction_amount", "The amount is not valid for " + action + ".");
                rec["transaction_amount"] = action == "authcomplete" ? amount ?? total : action == "authincrement" ? total + amount : total - amount;
                if (action == "authincrement") rec["auth_amount"] = (decimal)rec["auth_amount"] + amount;
                if (action == "authcomplete") rec["status_id"] = ApprovedSale;
            }
            rec["modified_ts"] = Now();
            return rec;
        }

        /// <summary>A router transaction charges the terminal's card; save_account stores it in a vault of the contact.</summary>
        static JObject Router(JObject r)
        {
            var term = Server.Settings.Locations.SelectMany(l => l.Terminals).FirstOrDefault(x => x.Id == (string)r["terminal_id"])
                ?? throw new Refusal("terminal_id", "No such terminal.");
            var rec = Charge(r, term);
            if ((bool?)r["save_account"] == true && (int)rec["status_id"] / 100 != 3 && rec["contact_id"] != null)
            {
                var vault = Vault(new JObject { ["title"] = "Card from terminal " + term.Title, ["location_id"] = rec["location_id"], ["contact_id"] = rec["contact_id"], ["previous_transaction_id"] = rec["id"] });
                rec["account_vault_id"] = Save("accountvaults", vault)["id"];
            }
            return rec;
        }

        /// <summary>A vault from an earlier transaction (previous_transaction_id), a card or a bank account.</summary>
        static JObject Vault(JObject v)
        {
            var rec = Merge(New(), v);
            rec["title"] = rec["title"] ?? "Account";
            if (v["previous_transaction_id"] is JToken prevId)
            {
                var t = Find("transactions", (string)prevId, "previous_transaction_id");
                if ((int)t["status_id"] / 100 == 3) throw new Refusal("previous_transaction_id", "A declined or failed transaction can not be stored.");
                foreach (var k in accountFields) rec[k] = rec[k] ?? t[k];
            }
            else
            {
                var pm = (string)v["payment_method"];
                if (pm != "cc" && pm != "ach") throw new Refusal("payment_method", "The payment method must be cc or ach.");
                Account(rec, pm, (string)v["account_number"], (string)v["exp_date"], (string)v["routing"]);
                if (pm == "cc" ? !Cards.Valid((string)rec["_card"]) : !Cards.ValidAba((string)rec["_routing"]))
                    throw new Refusal(pm == "cc" ? "account_number" : "routing", "The " + (pm == "cc" ? "card" : "routing") + " number is not valid.");
            }
            Check(rec, "location_id", "contact_id");
            return rec;
        }

        /// <summary>A keyed account on a record: the number is kept hidden (_card), its type, first six and last four shown.</summary>
        static JObject Account(JObject rec, string pm, string number, string exp, string routing)
        {
            if (string.IsNullOrEmpty(number)) throw new Refusal("account_number", "The account number is required.");
            if (pm == "cc" && (exp?.Length != 4 || !exp.All(char.IsDigit))) throw new Refusal("exp_date", "The expiry date must be given as MMyy.");
            if (pm == "ach" && string.IsNullOrEmpty(routing)) throw new Refusal("routing", "The routing number is required.");
            rec["_card"] = number;
            rec["_routing"] = routing;
            rec["exp_date"] = exp;
            rec["account_type"] = pm == "cc" ? Cards.Brand(number) : (string)rec["account_type"] ?? "checking";
            rec["first_six"] = pm == "cc" ? number.PadRight(6).Substring(0, 6) : null;
            rec["last_four"] = number.Substring(Math.Max(0, number.Length - 4));
            return rec;
        }

        /// <summary>A quick invoice needs location, title and due date (yyyy-MM-dd); amount_due is the sum of item_list.</summary>
        static JObject Invoice(JObject q)
        {
            Check(q, "title", "location_id");
            if (!DateTime.TryParseExact((string)q["due_date"], "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _))
                throw new Refusal("due_date", "The due date must be given as yyyy-MM-dd.");
            if (!(q["item_list"] is JArray items) || items.Count == 0) throw new Refusal("item_list", "At least one item is required.");
            var due = items.Sum(i => (decimal)i["Value"]);
            q["amount_due"] = due;
            q["remaining_balance"] = due.ToString("0.00", CultureInfo.InvariantCulture);
            q["is_active"] = q["active"] = true;
            return q;
        }

        static JObject LocationInfo(JObject loc)
        {
            var info = Out(loc);
            info["zip"] = loc["zip_code"];
            var terminals = Server.Settings.Locations.FirstOrDefault(l => l.Id == (string)loc["id"])?.Terminals ?? new List<Terminal>();
            info["terminals"] = new JArray(terminals.Select(t => new JObject { ["id"] = t.Id, ["title"] = t.Title }));
            return info;
        }

        /// <summary>location_id must name a location, contact_id (when given) a contact; the other fields are required.</summary>
        static JObject Check(JObject rec, params string[] fields)
        {
            foreach (var f in fields)
            {
                var v = (string)rec[f];
                if (f == "contact_id" ? v != null && !db["contacts"].ContainsKey(v) : f == "location_id" ? v == null || !db["locations"].ContainsKey(v) : string.IsNullOrWhiteSpace(v))
                    throw new Refusal(f, $"The {f.Replace('_', ' ')} is missing or names no record.");
            }
            return rec;
        }

        static JObject New() => new JObject { ["id"] = NewId(), ["created_ts"] = Now() };

        /// <summary>Copies the given fields, except id, hidden ones (_x), nulls and the raw account numbers.</summary>
        static JObject Merge(JObject rec, JObject changes)
        {
            foreach (var p in changes.Properties())
                if (!new[] { "id", "account_number", "routing" }.Contains(p.Name) && !p.Name.StartsWith("_") && p.Value.Type != JTokenType.Null)
                    rec[p.Name] = p.Value.DeepClone();
            rec["modified_ts"] = Now();
            return rec;
        }

        static JObject Save(string coll, JObject rec) => db[coll][(string)rec["id"]] = rec;

        static JObject Find(string coll, string id, string field = "id") =>
            id != null && db[coll].TryGetValue(id, out var rec) ? rec : throw (field == "id" ? NotFound(id) : new Refusal(field, $"No such record: {id}."));

        static Refusal NotFound(string id) => new Refusal("id", $"No such record: {id}.", 404);

        static IEnumerable<JObject> Filter(IEnumerable<JObject> recs, NameValueCollection q)
        {
            foreach (var key in q.AllKeys.Where(k => k != null && k != "page" && k != "per_page" && !string.IsNullOrEmpty(q[k])))
            {
                var v = q[key];
                var f = key == "locationid" ? "location_id" : key;
                if (f == "status") recs = recs.Where(r => ((int?)r["status_id"] / 100 == 1) == (v == "true"));
                else if (f.StartsWith("updated_at_"))
                {
                    var ts = new DateTimeOffset(DateTime.ParseExact(v, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).ToUnixTimeSeconds();
                    recs = recs.Where(r => f.EndsWith("from") ? (long)r["modified_ts"] >= ts : (long)r["modified_ts"] <= ts);
                }
                else recs = recs.Where(r => (string)r[f] == v);
            }
            return recs;
        }

        static Reply One(string key, JObject rec, int status = 200) => Reply.Json(new JObject { [key] = Out(rec) }, status);

        static Reply List(string key, IEnumerable<JObject> recs)
        {
            var list = new JArray(recs.Select(Out));
            // The stub does no paging: Filter drops page and per_page, and every matching record
            // comes back as a single page whose size equals the match count. A paged API would
            // instead split the records by per_page and return the page that was asked for.
            var pagination = new JObject { ["type"] = "page", ["total_count"] = list.Count, ["page_count"] = 1, ["page_number"] = 1, ["page_size"] = list.Count };
            return Reply.Json(new JObject { [key] = list, ["meta"] = new JObject { ["pagination"] = pagination } });
        }

        /// <summary>A record as answered: without hidden fields (_x) and nulls.</summary>
        static JObject Out(JObject rec)
        {
            var o = (JObject)rec.DeepClone();
            foreach (var p in o.Properties().Where(p => p.Name.StartsWith("_") || p.Value.Type == JTokenType.Null).ToList()) p.Remove();
            return o;
        }

        static string NewId() => Guid.NewGuid().ToString("N").Substring(0, 24);

        static long Now() => DateTimeOffset.UtcNow.ToUnixTimeSeconds();
    }
}
