/*
 * Builds the data for the hosted card-entry form that opens for an AR payment, and works out the
 * callback and form addresses that form needs. GetDataForPaymentForm looks up the payment, its
 * customer and its processing center, and returns form data only when the center's processing type
 * name contains "IxdeVo"; otherwise it returns null. It reuses the customer's stored card profile
 * or creates a new one through the shared helper, then packs profile, document, amount, merchant,
 * endpoint and callback values into the form parameters. The billing address is added unless the
 * customer is flagged as a cash customer. The CallBackURL getter sets isMobile as a side effect,
 * and HostedURL relies on that flag being set by the read just before it.
 */
using System;
using System.Collections.Generic;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Objects.CA;
using PX.CCProcessingBase;
using PX.Objects.CR;
using System.Linq;
using PX.Data;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Objects.AR;
using System.Text;
using System.Web;
using PX.Objects;
using PX.Common;
using Newtonsoft.Json.Linq;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;

namespace IxdeVo.CCProcessing.V2
{
    public class HostedPaymentFormProcessor : ICCHostedPaymentFormProcessor
    {
        /// <summary>
        /// Setting values from the constructor; the lazy helper below and the "CardConURL" lookup
        /// both read them.
        /// </summary>
        private readonly IEnumerable<SettingsValue> _Settings;
        private StaticObjects _IxdeVoObj;
        /// <summary>
        /// Built on first access from a new processing center graph plus the stored settings; later
        /// reads reuse the same helper.
        /// </summary>
        private StaticObjects IxdeVoObj
        {
            get
            {
                if(_IxdeVoObj == null)
                    _IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
                return _IxdeVoObj;
            }
        }
        public HostedPaymentFormProcessor(IEnumerable<SettingsValue> settings)
        {
            _Settings = settings;
        }
        /// <summary>
        /// Cached callback addresses; a null or whitespace value makes the matching getter rebuild
        /// it on the next read.
        /// </summary>
        private string _serviceOkCallbackUrl;
        private string _serviceCancelCalbackUrl;
        /// <summary>
        /// Set to true only by CallBackURL, when the address came from the mobile service endpoint.
        /// Nothing resets it, so once true it stays true for later reads on this instance.
        /// </summary>
        private bool isMobile = false;
        private string CallBackURL
        {
            get
            {
                // Sources are tried in order: session value, context slot, the helper applied to
                // the current HTTP context, then the mobile service endpoint. The first non-empty
                // result wins.
                string callbackUrl = string.Empty;
                // the connector URL is not known until it is demanded outside
                // so it is calculated here
                callbackUrl = PX.Common.PXContext.Session["CCPaymentConnectorUrl"] as string;
                if (string.IsNullOrEmpty(callbackUrl))
                {
                    callbackUrl = PXContext.GetSlot<string>("GetPaymentConnectorUrl");
                }
                if (string.IsNullOrEmpty(callbackUrl))
                {
                    callbackUrl = CCPaymentProcessingHelper.GetPaymentConnectorUrl(System.Web.HttpContext.Current);
                }
                if (string.IsNullOrEmpty(callbackUrl))
                {
                    // Acumatica MOBILE
                    // try to get mobile location
                    callbackUrl = CCServiceEndpointHelper.GetUrl(CCServiceAction.HostedTransaction, null);
                    if (!string.IsNullOrEmpty(callbackUrl))
                    {
                        isMobile = true;
                    }
                }
                return callbackUrl;
            }
        }

        private string HostedURL
        {
            get
            {
                string url = CallBackURL;
                if (isMobile)
                {
                    // Everything before "CCService?" is kept as the base, so "A/CCService?B"
                    // becomes "A/Frames/PaymentConnector.html". The next step then turns that into
                    // "A/Frames/CardConnectToken.aspx".
                    string baseUrl = url.Split(new string[] { "CCService?" }, StringSplitOptions.None)[0];
                    url = baseUrl + "Frames/PaymentConnector.html";
                }
                // A non-mobile address changes only if it contains "PaymentConnector.html";
                // otherwise it is returned unchanged.
                url = url.Replace("PaymentConnector.html", "CardConnectToken.aspx");
                return url;
            }
        }
        public static string CleanString(string dirtyString)
        {
            // Characters in this set are dropped and all others are kept in their original order;
            // for example, "Smith & Co." becomes "Smith  Co.", because the space and the period
            // are not in the set.
            var removeChars = new HashSet<char>("?&^$#@!()+-,:;<>’'-_*");
            var result = new StringBuilder(dirtyString.Length);

            foreach (char c in dirtyString)
            {
                if (!removeChars.Contains(c)) // prevent dirty chars
                    result.Append(c);
            }

            return result.ToString();
        }
        /// <summary> Callback URL to service to execute server side code (such as updating Payment batch) upon successful Hosted Form complete
        /// </summary>
        /// <remarks> Instead of relying on browser AJAX callback to finalize transactions, optional server-side 
        /// callback UR can be specified, so interested parties can get reliably notified about Hosted Form completion
        /// </remarks>
        public string ServiceOkCallbackUrl
        {
            get
            {
                // The OK address is built only when the current request's query carries a TranUID
                // that parses as a GUID. Otherwise it stays empty, and because empty counts as
                // whitespace, the address is rebuilt on every read.
                if (string.IsNullOrWhiteSpace(_serviceOkCallbackUrl))
                {
                    // Service URL for server-side successful completion callback. Set to EMPTY STRING if none.
                    string serviceOKUrl = string.Empty;
                    Dictionary<string, string> queryDict = GetUrlQueryDict();
                    if (queryDict.ContainsKey("TranUID"))
                    {
                        // GetUrlQueryDict returns a fresh dictionary that never contains "Result",
                        // so this Add cannot collide with an existing key.
                        queryDict.Add("Result", "Ok");
                        serviceOKUrl = CCServiceEndpointHelper.GetUrl(CCServiceAction.HostedTransaction, queryDict);
                    }
                    _serviceOkCallbackUrl = serviceOKUrl;
                }
                return _serviceOkCallbackUrl;
            }
            set
            {
                _serviceOkCallbackUrl = value;
            }
        }
        /// <summary> Callback URL to service to execute server side code (such as updating Payment batch) upon failure or cancel of Hosted Form activity
        /// </summary>
        /// <remarks> Instead of relying on browser AJAX callback to finalize transactions, optional server-side 
        /// callback UR can be specified, so interested parties can get reliably notified about Hosted Form completion
        /// </remarks>
        public string ServiceCancelUrl
        {
            get
            {
                if (string.IsNullOrWhiteSpace(_serviceCancelCalbackUrl))
                {
                    // Service URL for server-side cancellation callback. Set to EMPTY STRING if none.
                    string serviceCancelUrl = string.Empty;
                    // Unlike the OK address, the cancel address also requires the current request
                    // to be the CCService path itself.
                    if (UseServiceCallback())
                    {
                        Dictionary<string, string> queryDict = GetUrlQueryDict();
                        if (queryDict.ContainsKey("TranUID"))
                        {
                            queryDict.Add("Result", "Cancel");
                            serviceCancelUrl = CCServiceEndpointHelper.GetUrl(CCServiceAction.HostedTransaction, queryDict);
                        }
                    }
                    _serviceCancelCalbackUrl = serviceCancelUrl;
                }
                return _serviceCancelCalbackUrl;
            }
            set
            {
                _serviceCancelCalbackUrl = value;
            }
        }
        private bool UseServiceCallback()
        {
            bool result = false;

            // If operating in individual HTTP context, we can check, whether service is used as Callback to parent,
            // and thus no need to avoid recursively call this costly method
            if (System.Web.HttpContext.Current != null && HttpContext.Current.Request.Url != null)
            {
                HttpRequest currentRequest = System.Web.HttpContext.Current.Request;
                // With ApplicationPath "/", this gives "//CCService", which the next step
                // collapses to "/CCService"; with "/app", it gives "/app/CCService".
                string urlAbsolutePath = currentRequest.ApplicationPath + "/CCService";

                // Ensure it is one and only slash as separator
                urlAbsolutePath = urlAbsolutePath.Replace("//", "/");

                if (currentRequest.Url.AbsolutePath == urlAbsolutePath)
                {
                    result = true;
                }
            }

            return result;
        }
        // Dictionary with necessary address query parameters to identify individual transaction (through NoteID field)
        private Dictionary<string, string> GetUrlQueryDict()
        {
            // Only values present in the query are copied. NoteId and TranUID are copied only if
            // they parse as GUIDs, and are rewritten in Guid.ToString() form. Without an HTTP
            // request, the dictionary comes back empty.
            Dictionary<string, string> queryDict = new Dictionary<string, string>();

            HttpRequest currentRequest = HttpContext.Current?.Request;
            if (currentRequest != null)
            {
                // Get NoteIDs from URL of the request. 
                System.Collections.Specialized.NameValueCollection queryString = HttpUtility.ParseQueryString(currentRequest.Url.Query);
                string noteID = queryString.Get("NoteId");
                string docType = queryString.Get("DocType");
                string company = queryString.Get("CompanyName");
                string tranUID = queryString.Get("TranUID");

                if (docType != null)
                {
                    queryDict.Add("DocType", docType);
                }
                if (noteID != null && Guid.TryParse(noteID, out Guid nguid))
                {
                    queryDict.Add("NoteId", nguid.ToString());
                }
                if (tranUID != null && Guid.TryParse(tranUID, out Guid uguid))
                {
                    queryDict.Add("TranUID", uguid.ToString());
                }
                if (company != null)
                {
                    queryDict.Add("CompanyName", company);
                }
            }

            return queryDict;
        }

        HostedFormData ICCHostedPaymentFormProcessor.GetDataForPaymentForm(ProcessingInput inputData)
        {
            ARPaymentEntry arPaymentEntry = PXGraph.CreateInstance<ARPaymentEntry>();
            // The token is the base64 form of "user:password", encoded with the system default
            // text encoding.
            String token = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(IxdeVoObj.cardCon.UserName + ":" + IxdeVoObj.cardCon.Password));
            var ARPay = ARPayment.PK.Find(arPaymentEntry, inputData.DocumentData.DocType, inputData.DocumentData.DocRefNbr);
            var customer = Customer.PK.Find(arPaymentEntry, ARPay?.CustomerID);
            VCPBAccountDNSCExt custDNSC = customer != null ? PXCacheEx.GetExtension<DalreLia.DACExt.IxdeVoDoNotStoreCard.VCPBAccountDNSCExt>(customer) : null;
            VCPARRegister ARReg = ARPay != null ? PXCacheEx.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPARRegister>(ARPay) : null;
            // The center comes from the register extension's field when it is set, and otherwise
            // from the payment's own processing center.
            var Center = VCPCCProcessingCenter.PK.Find(arPaymentEntry, ARReg?.UsrCCProcessingCenterID ?? ARPay?.ProcessingCenterID);
            var isIxdeVoCenter = Center?.ProcessingTypeName?.Contains("IxdeVo");
            if (isIxdeVoCenter ?? false)
            {
                var CustPay = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.UK.Find(arPaymentEntry, ARReg?.UsrCCProcessingCenterID ?? ARPay?.ProcessingCenterID, ARPay?.PaymentMethodID, customer?.BAccountID);
                string profileID = "";
                ProfileGetAllResponse profileResponses = IxdeVoObj.cardCon.ProfileGetAll(CustPay?.CustomerCCPID ?? "");
                // The stored profile is reused only when the helper returns at least two entries
                // and the first one has an account ID. Otherwise a new profile is created, named
                // from the default contact's display name (or the account name if there is none)
                // and using that contact's email.
                if ((profileResponses?.Count ?? 0) < 2 || string.IsNullOrWhiteSpace(profileResponses?.FirstOrDefault()?.acctid))
                {
                    Contact bill = Contact.PK.Find(arPaymentEntry, customer.DefContactID);
                    Dictionary<string, string> custdatadict = new Dictionary<string, string>() {
                    {"name", bill?.DisplayName??customer.AcctName },
                    {"Email", bill?.EMail }
                };
                    // The customer's existing profile count for this center is passed along when
                    // the new profile is created.
                    int? profileCount = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.ProfileCount(arPaymentEntry, customer?.BAccountID, ARReg?.UsrCCProcessingCenterID);
                    profileID = IxdeVoObj.cardCon.Profile("", "", custdatadict, profileCount)?.profileid;
                }
                else
                {
                    profileID = CustPay.CustomerCCPID;
                }

                var paymentMethod = DalreLia.DACExt.IxdeVoFeatures.VCPPaymentMethod.PK.Find(arPaymentEntry, CustPay?.PaymentMethodID ?? ARPay?.PaymentMethodID);
                var paymentMethodExt = paymentMethod != null ? PXCache<PX.Objects.CA.PaymentMethod>.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPPaymentMethod>(paymentMethod) : null;


                // "CPID" is the account code with "CCPID" appended, so account "C001" gives
                // "C001CCPID". "mobileOK" carries the OK callback address as UTF-8 base64, so an
                // empty address encodes to an empty string.
                Dictionary<string, string> profileOnlyData = new Dictionary<string, string> {
                { "profile", profileID },
                { "CPID", customer.AcctCD + "CCPID" },
                { "PaymentMethodID", paymentMethod?.PaymentMethodID },
                { "ProcessingCenterID", ARPay?.ProcessingCenterID },
                { "verify", "false" },

                { "Type", inputData.TranType.ToString() },
                { "Amount", inputData.Amount.ToString() },
                { "Currency", inputData.CuryID },
                { "DocType", inputData.DocumentData.DocType },
                { "DocRefNbr", inputData.DocumentData.DocRefNbr },
                { "IsACH", (((paymentMethodExt?.UsrVCPIsACH) ?? false).ToString()) },
                { "TranUID", inputData.TranUID.ToString() },
                { "name", CleanString(customer.AcctName) },
                { "merchid", IxdeVoObj.cardCon.MerchantId },
                { "apiurl", _Settings.First(x => x.DetailID == "CardConURL").Value },
                { "clcallback", CallBackURL },
                // Acumatica MOBILE
                { "mobileOK", Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ServiceOkCallbackUrl ?? "")) },
            };
                var result = new HostedFormData()
                {
                    Token = token,
                    Caption = $"Charge Card for ${inputData.Amount:#,##0.00}",
                    Url = HostedURL,
                    UseGetMethod = false, // posted, so the token stays out of the address
                    Parameters = profileOnlyData,
                };
                // Address fields are added only for customers not flagged as cash customers, and
                // only when their default billing address record is found.
                if (!(custDNSC?.UsrCashCustomer ?? false))
                {
                    var addr = Address.PK.Find(arPaymentEntry, customer.DefBillAddressID);
                    if (addr != null)
                    {
                        result.Parameters.Add("address", addr.AddressLine1);
                        result.Parameters.Add("city", addr.City);
                        result.Parameters.Add("region", addr.State);
                        result.Parameters.Add("postal", addr.PostalCode);
                        result.Parameters.Add("country", addr.CountryID);
                    }
                }


                return result;

            }
            else { return null; }
        }
    }
}
