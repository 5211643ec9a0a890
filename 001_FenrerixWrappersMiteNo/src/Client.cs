/*
 * Wraps a payments REST API covering locations, account vaults, transactions, terminal (router)
 * transactions, contacts, device terminals and quick invoices. Each public method builds a request
 * object and hands it to RunCommand, which picks the endpoint URL from a command string, adds auth
 * headers from the public properties, serializes the body with Json.NET, sends it through
 * RestSharp and deserializes the reply into the requested type. URL, DeveloperID, UserApiKey and
 * UserID must be set before any call, because every request reads them. Failures are not thrown
 * from RunCommand: it catches exceptions and returns default, so callers see null, false or an
 * empty list. Details go into the LastError* properties, which the next call overwrites.
 */
using Newtonsoft.Json;
using Fenrerix.Wrappers.MiteNo.Endpoints;
using Fenrerix.Wrappers.MiteNo.Objects;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenrerix.Wrappers.MiteNo
{
    public class Client
    {
        /// <summary>
        /// Reassigned by RunCommand on every call with a recognised command string, so it holds the
        /// client for the most recent endpoint rather than one shared base address.
        /// </summary>
        private RestClient client;

        /// <summary>
        /// Backing fields for the read-only debug properties below; only RunCommand writes them,
        /// and each call that gets a response overwrites the message, code and trace.
        /// </summary>
        private string _LastErrorMessage;
        private string _LastErrorCode;
        private string _LastErrorTrace;
        /// <summary>
        /// Filled from the response object's "errors" property after a successful deserialize; the
        /// catch path and the null-response path leave it as an earlier call set it.
        /// </summary>
        private Errors _LastErrors;
        /// <summary>
        /// Sent with every request as the developer-id header.
        /// </summary>
        public string DeveloperID { get; set; }
        public string LocationID { get; set; }
        public string DepositAccountID { get; set; }
        public string UserID { get; set; }
        public string UserApiKey { get; set; }
        public string UserHashKey { get; set; }
        /// <summary>
        /// Base address the "/v2/..." endpoint paths are appended to, so it should not end with a
        /// slash or the URL would contain a double slash.
        /// </summary>
        public string URL { get; set; }

        #region Debug Fields
        /// <summary>
        /// After a response this holds ErrorMessage, or StatusDescription when that is null; after
        /// an exception it holds the exception message.
        /// </summary>
        public string LastErrorMessage
        { get 
            {
                return _LastErrorMessage;
            }
        }
        /// <summary>
        /// Full exception text (ToString) from RestSharp's ErrorException or from the caught
        /// exception; null when the last response carried no exception.
        /// </summary>
        public string LastErrorTrace
        {
            get
            {
                return _LastErrorTrace;
            }
        }
        /// <summary>
        /// Set to the HTTP status name (for example "OK" or "NotFound") after any response,
        /// successful or not; after a caught exception it holds the exception's Source instead.
        /// </summary>
        public string LastErrorCode
        {
            get
            {
                return _LastErrorCode;
            }
        }
        /// <summary>
        /// Only populated when the deserialized response type has a public property named exactly
        /// "errors"; otherwise it becomes null after each successful parse.
        /// </summary>
        public Errors LastErrors
        {
            get
            {
                return _LastErrors;
            }
        }
        #endregion


        /// <summary>
        ///  A primitive pattern for a command. This creates the restsharp call, adds headers and data and such and then runs 
        ///  the command. 
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="U"></typeparam>
        /// <param name="method">The method the simple programming to call (Get, Post, Put)</param>
        /// <param name="Command">Which endpoints is it being run against. Like Location or Vault or Transaction</param>
        /// <param name="URLParam">Additional portion of the URL, mostly used for specific records, or to encode filters</param>
        /// <param name="data">An object to convert to Json and send along in the body</param>
        /// <param name="filter">A dictionary of strings to put in the query string for inquiries that use filters</param>
        /// <returns></returns>
        private T RunCommand<T, U>
                (Method method, string Command, string URLParam = null, U data = default, Dictionary<string,string> filter = null)
        {            
            // T is the type the reply is parsed into and U the body type. Every failure ends in
            // the final return default, so callers must treat null, false or zero as "see the
            // LastError fields". The try block covers URL building, header setup, the HTTP call
            // and parsing alike.
            try
            {

                // All endpoint paths are rebuilt from URL on every call, so changing URL between
                // calls takes effect immediately.
                var routerURL = URL + "/v2/routertransactions";
                var tranURL = URL + "/v2/transactions";
                var vaultUrl = URL + "/v2/accountvaults";
                var conURL = URL + "/v2/contacts";
                var locURL = URL + "/v2/locations";
                var infoURL = URL + "/v2/locationinfos";
                var termURL = URL + "/v2/deviceterms";
                var invoiceURL = URL + "/v2/quickinvoices";

                // Command picks the collection path. Note "QuickInvoice" (singular) maps to the
                // quickinvoices path. The match is case-sensitive, so "locations" would fall
                // through to default.
                switch (Command)
                {
                    case "AccountVaults":
                        // URLParam handling, identical in every case: null or whitespace adds
                        // nothing; text starting with "?" is appended directly; anything else gets
                        // a "/" first. Example: Locations with "42" gives URL +
                        // "/v2/locations/42", with "?page=2" gives URL + "/v2/locations?page=2".
                        client = new RestClient(vaultUrl + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "LocationInfos":
                        client = new RestClient(infoURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "Locations":
                        client = new RestClient(locURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "RouterTransactions":
                        client = new RestClient(routerURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "Transactions":
                        client = new RestClient(tranURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "Contacts":
                        client = new RestClient(conURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "DeviceTerms":
                        client = new RestClient(termURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    case "QuickInvoice":
                        client = new RestClient(invoiceURL + (string.IsNullOrWhiteSpace(URLParam) ? "" : (URLParam.StartsWith("?") ? "" : "/") + URLParam));
                        break;
                    // No client is created here, so the request goes to whatever client an earlier
                    // call left in the field; before any call it is null, client?.Execute yields
                    // null and the method returns default.
                    default:
                        break;
                }

                // The request has no resource path of its own; the full address, including any
                // URLParam suffix, lives in the RestClient's base URL built above.
                RestRequest request = new RestRequest(method);                            
                
                // Auth travels only in headers taken from the properties at call time; a null
                // property value is passed to AddHeader as is.
                request.AddHeader("Cache-Control", "no-cache");
                request.AddHeader("developer-id", DeveloperID);
                request.AddHeader("Content-Type", "application/json");
                request.AddHeader("user-api-key", UserApiKey);
                request.AddHeader("user-id", UserID);

                // Body is added only when data is non-null. NullValueHandling.Ignore drops null
                // properties from the JSON, which lets partial objects such as the one built in
                // UpdateVaultCC send just the fields they set.
                if (data != null)
                    request.AddParameter("undefined", JsonConvert.SerializeObject(data, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore }), ParameterType.RequestBody);

                // A null filter is swapped for an empty dictionary so the loop simply adds
                // nothing; each pair becomes a query-string parameter, e.g. {"contact_id","7"}
                // adds contact_id=7.
                foreach (var i in filter ?? new Dictionary<string, string>()) 
                    request.AddParameter(i.Key, i.Value, ParameterType.QueryString);
                
                // Debug.Print is conditional on the DEBUG symbol, so these traces of the body and
                // response content appear only in debug builds.
                System.Diagnostics.Debug.Print(string.Join(" ", request.Parameters.Where(p => p.Type == ParameterType.RequestBody)));
                // Execute is synchronous; a null client produces a null response and skips
                // straight to return default.
                IRestResponse response = client?.Execute(request);

                System.Diagnostics.Debug.Print(response?.Content);

                if (response != null)
                {
                    // These are written for every response, including successes, so LastErrorCode
                    // reads "OK" after a good call and cannot by itself signal failure.
                    _LastErrorCode = response.StatusCode.ToString();
                    _LastErrorMessage = response.ErrorMessage ?? response.StatusDescription;
                    _LastErrorTrace = response.ErrorException?.ToString();

                    // A body, or any status other than 204, is parsed as T. Only an empty body
                    // with 204 No Content returns boxed true. That cast succeeds only when T is
                    // bool, bool? or object; for other T it throws InvalidCastException, which the
                    // catch turns into default. For example, DeleteLocation receiving 204 yields
                    // true, while GetLocation receiving 204 yields null.
                    if (!string.IsNullOrEmpty(response.Content) || response.StatusCode != System.Net.HttpStatusCode.NoContent)
                    {
                        // Let us try and make the response in an object.
                        var responseObject = JsonConvert.DeserializeObject<T>(response?.Content);
                        // Reflection looks up a property named "errors" on the runtime type of the
                        // parsed object. If there is none, or the object is null, _LastErrors
                        // becomes null. If the property exists but is not an Errors, the cast
                        // throws and the catch path runs.
                        _LastErrors = (Errors)(responseObject?.GetType()?.GetProperty("errors")?.GetValue(responseObject));
                        return responseObject;

                    }
                    else if (response.StatusCode == System.Net.HttpStatusCode.NoContent)
                        return (T)(object)true;
                    else
                        return (T)(object)false;

                }

            }
            catch(Exception ex)
            {
                // Exceptions from URL building, serialization, the HTTP call or deserialization
                // all land here; _LastErrors is not touched, so it may still hold a value from an
                // earlier call.
                _LastErrorTrace = ex.ToString();
                _LastErrorMessage = ex.Message;
                _LastErrorCode = ex.Source;
            }
            // Reached after a caught exception or when no response was produced: null for
            // reference types and bool?, false for bool.
            return default;
        }


        //  General Notes
        //  Often an endpoint requires you to retrive you won reference number ID to use in an update

        #region Location Info
        public LocationInfos GetLocationInfo()
        {
            // No body is sent; the Locationinfo type argument only satisfies U and is never
            // serialized.
            return RunCommand<LocationInfos, Locationinfo>(Method.GET, "LocationInfos");
        }
        #endregion

        #region Location Functions

        /// <summary>
        /// LocationID becomes the URL suffix, so a "?"-prefixed value would be sent as a query
        /// string instead of an id path; null or blank fetches the collection, which will not
        /// deserialize into the single-location envelope.
        /// </summary>
        public Location GetLocation(string LocationID)
        {
            return (RunCommand<LocationResp, LocationResp>(Method.GET, "Locations", LocationID))?.location;
        }

        /// <summary>
        /// With bool? as T, a failure returns null and the ?? converts it to false. A 204 returns
        /// true. A response with a body is parsed as a bool, and if that parse throws, the result
        /// is false.
        /// </summary>
        public bool DeleteLocation(string LocationID)
        {
            return (RunCommand<bool?, LocationResp>(Method.DELETE, "Locations", LocationID)) ?? false;
        }

        public Location CreateLocation(Location location)
        {
           // The location is wrapped in the same envelope type the reply is read into, and the
           // inner location is unwrapped on return, giving null on any failure.
           return (RunCommand<LocationResp, LocationResp>(Method.POST, "Locations", null, new LocationResp { location = location }))?.location;
        }

        public Location UpdateLocation(Location location)
        {
            // No URLParam is passed, so the PUT goes to the collection URL; any id must travel
            // inside the location object's own fields.
            return (RunCommand<LocationResp, LocationResp>(Method.PUT, "Locations", null, new LocationResp { location = location }))?.location;
        }

        public List<Location> GetLocations()
        {
            // Returns null, not an empty list, when the call fails.
            return RunCommand<LocationsResp, LocationsResp>(Method.GET, "Locations")?.locations;
        }

        #endregion

        #region Vault Information
        /// <summary>
        /// Title is always fixed here; PaymentMethod, TransactionID and LocationID are passed
        /// through untouched, so a caller-supplied payment method other than "cc" still gets the
        /// same title.
        /// </summary>
        public AccountVault CreateVaultFromTran(string TransactionID, string PaymentMethod, string LocationID)
        {
            //{
            // "title": "optional",
            // "payment_method": "cc",
            // "previous_transaction_id": "58",
            // "location_id": "1"
            //}
            //
            //should only return a vault.
            var vault = new AccountVault
            {
                title = "CC Account From Transaction",
                payment_method = PaymentMethod,
                previous_transaction_id = TransactionID,
                location_id = LocationID
            };
            // POST to the vault collection; null fields of the vault are omitted from the body by
            // RunCommand's serializer settings.
            return (RunCommand<AccountVaultResp, AccountVaultResp>(Method.POST, "AccountVaults", null, new AccountVaultResp { accountvault = vault}))?.accountvault;
        }

        /// <summary>
        /// ContactID (optional) makes the vault the contact's, so GetVaults(contactID) lists it; Routing is the bank
        /// routing number of an "ach" vault.
        /// </summary>
        public AccountVault CreateVaultCC(string title, string PaymentMethod, string LocationID, string AccountNum, string ExpDate, string ContactID = null, string Routing = null)
        {
            //{
            // "title": "optional",
            // "payment_method": "cc",
            // "location_id": "1",
            // "account_number": "4006019999999999",
            // "exp_date": "1220"
            //}
            //should only return a vault.
            var vault = new AccountVault
            {
                title = string.IsNullOrWhiteSpace(title) ? "CC Account From Transaction" : title,
                payment_method = PaymentMethod,                
                location_id = LocationID,
                account_number = AccountNum,
                exp_date = ExpDate,
                contact_id = ContactID,
                routing = Routing
            };
            // A blank or whitespace title falls back to the same default title used by
            // CreateVaultFromTran; ContactID and Routing stay null when omitted and are then left
            // out of the JSON.
            return (RunCommand<AccountVaultResp, AccountVaultResp>(Method.POST, "AccountVaults", null, new AccountVaultResp { accountvault = vault}))?.accountvault;
        }

        /// <summary>
        /// Only the expiry and billing fields are set; because nulls are dropped from the body,
        /// passing null for any argument leaves that field out of the update entirely.
        /// </summary>
        public AccountVault UpdateVaultCC(string VaultID, string ExpDate, string address, string city, string state, string zip)
        {
            var vault = new AccountVault
            {
                exp_date = ExpDate,
                billing_address = address,
                billing_city = city,
                billing_state = state,
                billing_zip = zip
            };

            // VaultID becomes the path suffix, e.g. "12" gives URL + "/v2/accountvaults/12".
            return (RunCommand<AccountVaultResp, AccountVaultResp>(Method.PUT, "AccountVaults", VaultID, new AccountVaultResp { accountvault = vault }))?.accountvault;
        }

        public AccountVault GetVault(string VaultID)
        {
            // Null or blank VaultID hits the collection URL, whose list reply will not fill the
            // single-vault envelope, so the result is null or an exception-driven default.
            return (RunCommand<AccountVaultResp, AccountVaultResp>(Method.GET, "AccountVaults", VaultID))?.accountvault;
        }
        
        public List<AccountVault> GetVaults()
        {
            // Unfiltered list of vaults; null on failure.
            return RunCommand<AccountVaultsResp, AccountVaultsResp>(Method.GET, "AccountVaults")?.accountvaults;
        }

        public List<AccountVault> GetVaults(string contactID)
        {
            // The contact id is sent as the contact_id query parameter rather than in the path.
            return RunCommand<AccountVaultsResp, AccountVaultsResp>(Method.GET, "AccountVaults", null, null, new Dictionary<string, string>() { { "contact_id", contactID } })?.accountvaults;
        }

        public bool DeleteVault(string VaultID)
        {
            // Same bool? pattern as DeleteLocation: failure or an unparseable body gives false.
            return (RunCommand<bool?, AccountVaultResp>(Method.DELETE, "AccountVaults", VaultID)) ?? false;
        }


        #endregion

        #region Non Terminal Transactions 
        /// <summary>
        /// The caller's transaction object is modified in place: its action is overwritten with
        /// "sale" before posting.
        /// </summary>
        public Transaction RunSale(Transaction transaction)
        {
            transaction.action = "sale";
            // Every transaction method posts a TransactionReqResp envelope and returns the inner
            // transaction, or null when RunCommand fails.
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Charges a stored card by vault id instead of a card number; order number may be null and
        /// is then omitted.
        /// </summary>
        public Transaction RunTokenCCSale(string LocationID, decimal Amount, string VaultID, string OrderNum)
        {
            var transaction = new Transaction
            {
                action = "sale",
                payment_method = "cc",
                account_vault_id = VaultID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// save_account is true only when a non-blank ContactID is given. This is sent to the
        /// router-transactions endpoint and returns a Routertransaction rather than a Transaction.
        /// </summary>
        public Routertransaction RunTerminalCCSale(string LocationID, string ContactID, decimal Amount, string TermialID, string OrderNum)
        {
            var routerTransaction = new Routertransaction
            {
                action = "sale",
                payment_method = "cc",
                contact_id = ContactID,
                save_account = !string.IsNullOrWhiteSpace(ContactID),
                terminal_id = TermialID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            // Posts the router envelope and unwraps routertransaction, null on failure.
            return (RunCommand<RouterTransactionReqResp, RouterTransactionReqResp>(Method.POST, "RouterTransactions", null, new RouterTransactionReqResp { routertransaction = routerTransaction }))?.routertransaction;
        }

        /// <summary>
        /// Raw card number and expiry go in the body; the expiry is passed as given, with no format
        /// check here.
        /// </summary>
        public Transaction RunCCSale(string LocationID, decimal Amount, string AccountNumber, string ExpDate, string OrderNum)
        {
            var transaction = new Transaction
            {
                action = "sale",
                payment_method = "cc",
                account_number = AccountNumber,
                exp_date = ExpDate,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// ACH charges use action "debit" with SEC code "WEB" rather than "sale".
        /// </summary>
        public Transaction RunTokenACHSale(string LocationID, decimal Amount, string VaultID, string OrderNum)
        {
            var transaction = new Transaction
            {
                action = "debit",
                ach_sec_code = "WEB",
                payment_method = "ach",
                account_vault_id = VaultID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Account type is always "checking" here; the routing and account numbers are passed
        /// through unchecked.
        /// </summary>
        public Transaction RunACHSale(string LocationID, decimal Amount, string RoutingNumber, string AccountNumber, string AccountHolderName, string OrderNum)
        {
            var transaction = new Transaction
            {
                action = "debit",
                ach_sec_code = "WEB",
                account_holder_name = AccountHolderName,
                payment_method = "ach",
                account_number = AccountNumber,
                routing = RoutingNumber,
                account_type = "checking",
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Like RunSale, this overwrites the action of the caller's object with "refund".
        /// </summary>
        public Transaction RunRefund(Transaction transaction)
        {
            transaction.action = "refund";
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// No location or order number is set, so those fields are omitted from the body; the
        /// refund is tied to the earlier transaction only through previous_transaction_id.
        /// </summary>
        public Transaction RunRefund(string PaymentMethod, string TransactionID, decimal Amount)
        {
            //  Ref 10.4.3 Perform refund a transaction by Transaction ID
            var transaction = new Transaction
            {
                action = "refund",
                payment_method = PaymentMethod,
                previous_transaction_id = TransactionID,
                transaction_amount = Amount,
            };

            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Mirrors RunTerminalCCSale with action "refund"; save_account again depends on ContactID
        /// being non-blank.
        /// </summary>
        public Routertransaction RunTerminalCCRefund(string LocationID,  string ContactID, decimal Amount, string TerminalID, string OrderNum)
        {
            var routerTransaction = new Routertransaction
            {
                action = "refund",
                contact_id = ContactID,
                save_account = !string.IsNullOrWhiteSpace(ContactID),
                payment_method = "cc",                
                terminal_id = TerminalID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<RouterTransactionReqResp, RouterTransactionReqResp>(Method.POST, "RouterTransactions", null, new RouterTransactionReqResp { routertransaction = routerTransaction }))?.routertransaction;
        }

        /// <summary>
        /// Refunds to a stored card through its vault id.
        /// </summary>
        public Transaction RunTokenCCRefund(string LocationID, decimal Amount, string VaultID, string OrderNum)
        {
            // {
            //  "action":"refund",
            //  "payment_method":"cc",
            //  "account_vault_id":"1",
            //  "transaction_amount":10,
            //  "location_id":"1",
            //  "order_num" : "1234", optional
            //}
            var transaction = new Transaction
            {
                action = "refund",
                payment_method = "cc",
                account_vault_id = VaultID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Refund to a card given by number and expiry.
        /// </summary>
        public Transaction RunCCRefund(string LocationID, decimal Amount, string AccountNumber, string ExpDate, string OrderNum)
        {
            var transaction = new Transaction
            {
                action = "refund",
                payment_method = "cc",
                account_number = AccountNumber,
                exp_date = ExpDate,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Token ACH refunds send action "credit", unlike RunACHRefund below, which sends "refund".
        /// </summary>
        public Transaction RunTokenACHRefund(string LocationID, decimal Amount, string VaultID, string OrderNum)
        {
            //{
            //  "action": "credit",
            //  "ach_sec_code": "WEB",
            //  "payment_method": "ach",
            //  "account_vault_id": "1",
            //  "transaction_amount": 20,
            //  "location_id" : "1",
            //        "order_num" : "1"optional
            //}
            var transaction = new Transaction
            {
                action = "credit",
                payment_method = "ach",
                ach_sec_code = "WEB",
                account_vault_id = VaultID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Account type is always "checking", the same as RunACHSale.
        /// </summary>
        public Transaction RunACHRefund(string LocationID, decimal Amount, string RoutingNumber, string AccountNumber, string AccountHolderName, string OrderNum)
        {
            //{
            //  "action":"refund",
            //  "ach_sec_code": "WEB",
            //  "payment_method":"ach",
            //  "account_number":"12345678",
            //  "routing":"056299587",
            //  "account_type":"checking",
            //  "transaction_amount" : 20,
            //  "location_id" : "1",
            //        "order_num" : "1"optional
            //}
            var transaction = new Transaction
            {
                action = "refund",
                ach_sec_code = "WEB",
                account_holder_name = AccountHolderName,
                payment_method = "ach",
                account_number = AccountNumber,
                routing = RoutingNumber,
                account_type = "checking",
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Sets action to "authonly" on the caller's object, reserving funds without settling them.
        /// </summary>
        public Transaction RunAuthorize(Transaction transaction)
        {
            transaction.action = "authonly";
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Unlike the terminal sale and refund, save_account is always true here, even when
        /// ContactID is null or blank.
        /// </summary>
        public Routertransaction RunTerminalCCAuthorize(string LocationID, string ContactID, decimal Amount, string TerminalID, string OrderNum)
        {
            //{
            //   "action":"authonly",
            //   "payment_method":"cc",
            //   "terminal_id":"1",
            //   "contact_id":"m3g14pmgl",
            //   "save_account":true,
            //   "transaction_amount":29.99,
            //   "location_id" : "1",
            //        "order_num" : "1"optional
            //}
            var routerTransaction = new Routertransaction
            {
                action = "authonly",
                payment_method = "cc",
                terminal_id = TerminalID,
                contact_id = ContactID,
                save_account = true,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<RouterTransactionReqResp, RouterTransactionReqResp>(Method.POST, "RouterTransactions", null, new RouterTransactionReqResp { routertransaction = routerTransaction }))?.routertransaction;
        }

        /// <summary>
        /// Authorization against a stored card vault.
        /// </summary>
        public Transaction RunTokenCCAuthorize(string LocationID, decimal Amount, string VaultID, string OrderNum)
        {
            //{
            //  "action":"authonly",
            //  "payment_method":"cc",
            //  "account_vault_id":"1",
            //  "transaction_amount":10,
            //  "location_id":"1",
            //        "order_num" : "1"optional
            //}
            var transaction = new Transaction
            {
                action = "authonly",
                payment_method = "cc",
                account_vault_id = VaultID,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Authorization with a raw card number and expiry.
        /// </summary>
        public Transaction RunCCAuthorize(string LocationID, decimal Amount, string AccountNumber, string ExpDate, string OrderNum)
        {
            //{
            //  "action":"authonly",
            //  "payment_method":"cc",
            //  "account_number":"4007000000027",
            //  "exp_date":"1231",
            //  "transaction_amount":100,
            //  "location_id":"1",
            //        "order_num" : "1"optional
            //}
            var transaction = new Transaction
            {
                action = "authonly",
                payment_method = "cc",
                account_number = AccountNumber,
                exp_date = ExpDate,
                transaction_amount = Amount,
                location_id = LocationID,
                order_num = OrderNum
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.POST, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// URLParam is null, so the PUT goes to the collection URL and the transaction id can only
        /// travel inside the body.
        /// </summary>
        public Transaction RunCapture(Transaction transaction)
        {
            transaction.action = "authcomplete";
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Only action and amount are in the body; the transaction is identified by the path
        /// suffix, e.g. "58" gives URL + "/v2/transactions/58".
        /// </summary>
        public Transaction RunCCCapture(string TransactionID, decimal Amount)
        {
            //  NOTE orginial amount should be the same or less then the authonly amount
            var transaction = new Transaction
            {
                action = "authcomplete",
                transaction_amount = Amount
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", TransactionID, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// PUT to the collection URL with no id in the path.
        /// </summary>
        public Transaction RunAuthIncrement(Transaction transaction)
        {
            transaction.action = "authincrement";   //  You must provide the transation with the TransactionID you are going to modify
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Id goes in the path and only action and amount in the body, the same shape as
        /// RunCCCapture.
        /// </summary>
        public Transaction RunAuthIncrement(string TransactionID, decimal Amount)
        {
            var transaction = new Transaction
            {
                action = "authincrement",
                transaction_amount = Amount
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", TransactionID, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Overwrites the caller's action with "void" and PUTs to the collection URL.
        /// </summary>
        public Transaction RunVoid(Transaction transaction)
        {
            //  You must provide the transation with the TransactionID you are going to void
            transaction.action = "void";
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// The body holds nothing but the action; the target comes entirely from the TransactionID
        /// path suffix.
        /// </summary>
        public Transaction RunCCVoid(string TransactionID)
        {
            var transaction = new Transaction
            {
                action = "void"
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", TransactionID, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Same shape as RunVoid: the caller's object is modified and no id is placed in the path.
        /// </summary>
        public Transaction RunPartialReversal(Transaction transaction)
        {
            //  You must provide the transation with the TransactionID you are going to reverse
            transaction.action = "partialreversal";
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", null, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// Id in the path, with action and amount in the body.
        /// </summary>
        public Transaction RunPartialReversal(string TransactionID, decimal Amount)
        {
            var transaction = new Transaction
            {
                action = "partialreversal",
                transaction_amount = Amount
            };
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.PUT, "Transactions", TransactionID, new TransactionReqResp { transaction = transaction }))?.transaction;
        }

        /// <summary>
        /// GET with the id as path suffix; null on failure.
        /// </summary>
        public Transaction RunInquiry(string TransactionID)
        {
            return (RunCommand<TransactionReqResp, TransactionReqResp>(Method.GET, "Transactions", TransactionID, null))?.transaction;
        }

        public List<Transaction> RunFilteredInquiry(string TransactionID, Dictionary<string, string> filter)
        {
            /* 3.16 Inquire Transactions with Filter
            This endpoint provides a transaction list for the given developer using different filters.

            Note: All filters are optional, you can use single filter or multiple filters at a time.

            Filters
            updated_at_from   optional  Timestamp  The updated_at date "from" in "Y-m-d H:i:s" ex: "2018-01-01 00:00:00"
            updated_at_to     optional  Timestamp  The updated_at date "to" in "Y-m-d H:i:s" ex: "2018-01-01 00:00:00"
            order_num         optional  string     The transaction order number
            status            optional  string     Transaction status: true for success and false for fails
            payment_method    optional  string     it could be one of cash/ach/cc
            sec_code          optional  string     it could be one of : (WEB/ CCD/ PPD/ TEL) fo ACH transactions only
            per_page          optional  int        transactions count per page
            page              optional  int        the page number

            The filters are sent as query string parameters.
            Here We present as List<Transaction> after unpacking the meta data
            */

            // TransactionID becomes the URL suffix. An empty string queries the whole collection,
            // and a value starting with "?" is passed as a raw query string. The filter pairs are
            // added as query parameters. Callers get an empty list rather than null on failure,
            // so an error cannot be told apart from "no matches" without checking the last-error
            // fields.
            return (RunCommand<TransactionsReqResp, TransactionsReqResp>(Method.GET, "Transactions", TransactionID, null, filter))?.transactions ?? new List<Transaction>();
        }

        /// <summary>
        /// Passing "" means no path suffix, so the query hits the transaction collection with
        /// order_num as its only query parameter; the result is never null.
        /// </summary>
        public List<Transaction> RunInquiryByOrderNum(string OrderNum)
        {
            //  We just use RunFilteredInquiry and send no additional data then order_num
            return RunFilteredInquiry("", new Dictionary<string, string> { { "order_num", OrderNum } });
        }

        #endregion
        #region Contact methods

        /// <summary>
        /// GET by id with no body; null on failure.
        /// </summary>
        public Contact GetContact(string ContactID)
        {
            return (RunCommand<ContactReqResp, ContactReqResp>(Method.GET, "Contacts", ContactID))?.contact ;
        }

        /// <summary>
        /// The location is sent as the query key "locationid", not in the path; null is returned on
        /// failure.
        /// </summary>
        public List<Contact> GetContacts(string LocationID)
        {
            return RunCommand<ContactsReqResp, ContactsReqResp>(Method.GET, "Contacts", null, null, new Dictionary<string, string> { { "locationid", LocationID } })?.contacts;
        }

        /// <summary>
        /// Only the location and names are set, and null names are left out of the body.
        /// </summary>
        public Contact CreateContact(string locationID, string FirstName, string LastName)
        {
            var contact = new Contact
            {
                location_id = locationID,
                first_name = FirstName,
                last_name = LastName
            };

            return (RunCommand<ContactReqResp, ContactReqResp>(Method.POST, "Contacts", null, new ContactReqResp { contact = contact}))?.contact;
        }

        /// <summary>
        /// T is plain bool here, so failure returns false through default rather than null; a 204
        /// returns true.
        /// </summary>
        public bool DeleteContact(string contactID)
        {
            return (RunCommand<bool, ContactReqResp>(Method.DELETE, "Contacts", contactID));
        }

        #endregion
        #region Terminal Methods
        //  Terminks are in reallity  DeviceTerms, since that is what the endpoint/route is called

        public Deviceterm GetTerminal(string TerminalID)
        {
            // Terminals are served by the device-terms endpoint; the id becomes the path suffix.
            return (RunCommand<DeviceTermResp, DeviceTermResp>(Method.GET, "DeviceTerms", TerminalID))?.deviceterm;
        }

        public List<Deviceterm> GetTerminals(Dictionary<String, String> filter)
        {
            // A null filter sends no query parameters; failure yields an empty list.
            return (RunCommand<DeviceTermsResp, DeviceTermsResp>(Method.GET, "DeviceTerms", null, null, filter))?.deviceterms ?? new List<Deviceterm>();
        }
        #endregion

        #region QuickInvoice Methods

        /// <summary>
        /// The due date's time part is dropped by the "yyyy-MM-dd" format. ItemList is copied to an
        /// array of key/value pairs; a null ItemList makes ToArray throw here, outside RunCommand,
        /// so the exception reaches the caller.
        /// </summary>
        public QuickInvoice CreateQuickInvoice(string LocationID, DateTime DueDate, string Title, Dictionary<string, decimal> ItemList)
        {
            var invoice = new QuickInvoice
            {
                location_id = LocationID,
                due_date = DueDate.ToString("yyyy-MM-dd"),
                title = Title,
                item_list = ItemList.ToArray()
            };

            // Posts to the quick-invoice collection and unwraps the created invoice.
            return (RunCommand<QuickInvoiceResp, QuickInvoiceResp>(Method.POST, "QuickInvoice", null, new QuickInvoiceResp { quickinvoice = invoice }))?.quickinvoice;
        }
        /// <summary>
        /// The invoice's own id becomes the path suffix; a null invoice throws before RunCommand is
        /// reached, and a null id turns the PUT into one against the collection URL.
        /// </summary>
        public QuickInvoice UpdateQuickInvoice(QuickInvoice invoice)
        {
            return (RunCommand<QuickInvoiceResp, QuickInvoiceResp>(Method.PUT, "QuickInvoice", invoice.id,  new QuickInvoiceResp { quickinvoice = invoice }))?.quickinvoice;
        }

        /// <summary>
        /// bool? pattern, so a failure or an unparseable body gives false.
        /// </summary>
        public bool DeleteQuickInvoice(string ID)
        {
            return RunCommand<bool?, QuickInvoiceResp>(Method.DELETE, "QuickInvoice", ID) ?? false;
        }

        /// <summary>
        /// GET by id; null on failure.
        /// </summary>
        public QuickInvoice GetQuickInvoice(string id)
        {
            return RunCommand<QuickInvoiceResp, QuickInvoiceResp>(Method.GET, "QuickInvoice", id)?.quickinvoice;
        }

        /// <summary>
        /// A null filter sends no query parameters; failure yields an empty list.
        /// </summary>
        public List<QuickInvoice> GetQuickInvoices(Dictionary<String, String> filter)
        {
            return RunCommand<QuickInvoicesResp, QuickInvoicesResp>(Method.GET, "QuickInvoice", null, null, filter)?.quickinvoices ?? new List<QuickInvoice>();
        }

        /// <summary>
        /// URLParam "{InvoiceID}/files" gives URL + "/v2/quickinvoices/{InvoiceID}/files". The byte
        /// array goes through the same JSON serializer, which Json.NET writes as a base64 string,
        /// and the reply is parsed as a plain object.
        /// </summary>
        public Object QuickInvoiceAddFile(string InvoiceID, byte[] file)
        {
            return RunCommand<Object, byte[]>(Method.POST, "QuickInvoice", $"{InvoiceID}/files", file);
        }

        /// <summary>
        /// T is plain bool, so a 204 gives true and any failure gives false; the path combines the
        /// invoice id and file id.
        /// </summary>
        public bool QuickInvoiceDeleteFile(string InvoiceID, string FileID)
        {
            return RunCommand<bool, Object>(Method.DELETE, "QuickInvoice", $"{InvoiceID}/files/{FileID}");
        }
        #endregion
    }
}
