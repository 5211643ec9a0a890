/*
 * Builds the hosted payment form for a payment document. It looks up the customer, processing
 * center and customer payment method, and creates a remote contact when the customer has no stored
 * processing-center profile. It returns a form that is posted to a token page with the
 * credentials, amount, document keys and callback URLs. The callback URL comes from the first
 * non-empty of four sources: session, a context slot, the current HTTP context, then the service
 * endpoint helper. Only that last source sets isMobile, so HostedURL reads CallBackURL before it
 * tests the flag. The remote connection is created lazily, once per instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Fenrerix.Wrappers.MiteNo.Objects;
using PX.CCProcessingBase.Interfaces.V2;
using PX.CCProcessingBase;
using PX.CCProcessingBase.Json;
using PX.Common;
using PX.CS;
using PX.Data;
using PX.Objects.CA;
using PX.CS.Contracts.Interfaces;
using PX.Objects.AR;
using PX.Objects.CR;
using System.Collections.Specialized;
using System.Web.Script.Serialization;
using PX.CCProcessingBase.Protobuf;
using PX.CCProcessingBase.Attributes;
using PX.CCProcessingBase.Common;
using PX.CCProcessingBase.Protobuf.LegacyData;
using PX.Api.Models;
using Newtonsoft.Json.Linq;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class HostedPaymentFormProcessor : ICCHostedPaymentFormProcessor
    {
        private readonly IEnumerable<SettingsValue> _Settings;
        private StaticObjects _IxdeVoObj;

		/// <summary>
		/// Creates the connection on first access with a new CCProcessingCenterMaint graph and
		/// reuses it for the life of this processor.
		/// </summary>
		private StaticObjects IxdeVoObj
		{
			get
			{
				if (this._IxdeVoObj == null)
					this._IxdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), this._Settings);
				return this._IxdeVoObj;
			}
		}
		/// <summary>
		/// Set only as a side effect of the CallBackURL getter and never reset to false.
		/// </summary>
		private bool isMobile = false;
        private string _serviceOkCallbackUrl;
        private string _serviceCancelCalbackUrl;

        public HostedPaymentFormProcessor(IEnumerable<SettingsValue> settings)
        {
            this._Settings = settings;
        }

        private string CallBackURL
        {
            get
            {
                var connectorUrl = string.Empty;
                {
                    connectorUrl = PXContext.Session["CCPaymentConnectorUrl"] as string;
                    if (string.IsNullOrEmpty(connectorUrl))
                    {
                        connectorUrl = PXContext.GetSlot<string>("GetPaymentConnectorUrl");
                    }
                    if (string.IsNullOrEmpty(connectorUrl))
                    {
                        connectorUrl = CCPaymentProcessingHelper.GetPaymentConnectorUrl(HttpContext.Current);
                    }
                    if (string.IsNullOrEmpty(connectorUrl))
                    {
                        connectorUrl = CCServiceEndpointHelper.GetUrl(CCServiceAction.paymentformcallback, null);
                        if (!string.IsNullOrEmpty(connectorUrl))
                        {
                            isMobile = true;
                        }
                    }
                }
                return connectorUrl;
            }
        }

		private string HostedURL
		{
			get
			{
				var pageUrl = CallBackURL;
				if (!isMobile)
				{

				}
				else
				{
					// Keeps the part before the first "CCService?" and appends the frames page.
					// For example, ".../CCService?x=1" becomes ".../Frames/PaymentConnector.html",
					// which the next line turns into ".../Frames/FenrerixConnectToken.aspx".
					pageUrl = pageUrl.Split(new string[] { "CCService?" }, StringSplitOptions.None)[0] + "Frames/PaymentConnector.html";
				}
				// A non-mobile URL is changed only if it contains "PaymentConnector.html";
				// otherwise it is returned as found.
				pageUrl = pageUrl.Replace("PaymentConnector.html", "FenrerixConnectToken.aspx");
				return pageUrl;
			}
		}

		/// <summary>
		/// Drops every character in the set and keeps all others, spaces included. For example,
		/// "O'Neil &amp; Co." becomes "ONeil  Co.".
		/// </summary>
		public static string CleanString(string dirtyString)
        {
            HashSet<char> removeChars = new HashSet<char>("?&^$#@!()+-,:;<>’'-_*");
            StringBuilder result = new StringBuilder(dirtyString.Length);
            foreach (char c in dirtyString)
                if (!removeChars.Contains(c)) // prevent dirty chars
                    result.Append(c);
            return result.ToString();
        }

        public string ServiceOkCallbackUrl
        {
            get
            {
                // An empty result is never cached, because IsNullOrWhiteSpace treats it as unset,
                // so the URL is rebuilt on every get until a TranUID appears in the query.
                if (string.IsNullOrWhiteSpace(_serviceOkCallbackUrl))
                {
                    string url = "";
                    var queryDict = GetUrlQueryDict();
                    if (queryDict.ContainsKey("TranUID"))
                    {
                        // GetUrlQueryDict never adds a "Result" key, so this Add cannot hit a
                        // duplicate.
                        queryDict.Add("Result", "Ok");
                        url = CCServiceEndpointHelper.GetUrl(CCServiceAction.paymentformcallback, queryDict);
                    }
                    _serviceOkCallbackUrl = url;

                }
                return _serviceOkCallbackUrl;
            }
            set
            {
                _serviceOkCallbackUrl = value;
            }
        }

        public string ServiceCancelUrl
        {
            get
            {
                if (string.IsNullOrWhiteSpace(_serviceCancelCalbackUrl))
                {
                    string url = "";
                    // Unlike the OK URL, the cancel URL also requires the current request to be
                    // the CCService endpoint itself.
                    if (UseServiceCallback())
                    {
                        var queryDict = GetUrlQueryDict();
                        if (queryDict.ContainsKey("TranUID"))
                        {
                            queryDict.Add("Result", "Cancel");
                            url = CCServiceEndpointHelper.GetUrl(CCServiceAction.paymentformcallback, queryDict);
                        }
                    }
                    _serviceCancelCalbackUrl = url;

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
            if (HttpContext.Current != null)
            {
                if (HttpContext.Current.Request.Url != null)
                {
                    HttpRequest request = HttpContext.Current.Request;
                    // With ApplicationPath "/" this gives "//CCService", which the next line turns
                    // into "/CCService"; with "/app" it gives "/app/CCService". The later
                    // comparison is case-sensitive.
                    string serviceUrl = request.ApplicationPath + "/CCService";
                    serviceUrl = serviceUrl.Replace("//", "/");

                    if (request.Url.AbsolutePath == serviceUrl)
                    {
                        result = true;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Copies only four query keys. NoteId and TranUID are kept only when they parse as GUIDs,
        /// and are re-emitted in Guid.ToString form. DocType and CompanyName pass through
        /// unchanged.
        /// </summary>
        private Dictionary<string, string> GetUrlQueryDict()
        {
            var queryDict = new Dictionary<string, string>();

            HttpRequest request = HttpContext.Current?.Request;
            if (request != null)
            {
                NameValueCollection queryString = HttpUtility.ParseQueryString(request.Url.Query);

                string noteId = queryString.Get("NoteId");
                string docType = queryString.Get("DocType");
                string company = queryString.Get("CompanyName");
                string tranUID = queryString.Get("TranUID");

                if (docType != null)
                {
                    queryDict.Add("DocType", docType);
                }
                Guid noteIdGuid;
                if (noteId != null && Guid.TryParse(noteId, out noteIdGuid))
                {
                    queryDict.Add("NoteId", noteIdGuid.ToString());
                }
                Guid tranUIDGuid;
                if (tranUID != null && Guid.TryParse(tranUID, out tranUIDGuid))
                {
                    queryDict.Add("TranUID", tranUIDGuid.ToString());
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
			var graph = PXGraph.CreateInstance<ARPaymentEntry>();
			var doc = ARPayment.PK.Find(graph, inputData.DocumentData.DocType, inputData.DocumentData.DocRefNbr);
			var customer = Customer.PK.Find(graph, doc?.CustomerID);
			var ixdevoSetCust = customer?.GetExtension<VCPBAccountDNSCExt>();
			var aRRegisterExt = doc?.GetExtension<VCPARRegister>();
			// A processing center set in the document's extension field takes precedence over the
			// document's own ProcessingCenterID.
			var processingCenter = DalreLia.DACExt.IxdeVoFeatures.VCPCCProcessingCenter.PK.Find(graph, aRRegisterExt?.UsrCCProcessingCenterID ?? doc?.ProcessingCenterID);
			// For a center whose type name lacks "IxdeVo", no form data is built and null is
			// returned.
			if (processingCenter?.ProcessingTypeName?.Contains("IxdeVo") == true)
			{
				var customerPaymentMethod = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.UK.Find(graph, aRRegisterExt?.UsrCCProcessingCenterID ?? doc?.ProcessingCenterID, doc?.PaymentMethodID, customer?.BAccountID);
				// Ordered by instanceID descending, so the single row read is the most recent
				// profile record for this customer and center.
				CustomerProcessingCenterID customerCCPID = PXSelect<CustomerProcessingCenterID, Where<CustomerProcessingCenterID.bAccountID, Equal<Required<CustomerProcessingCenterID.bAccountID>>, And<CustomerProcessingCenterID.cCProcessingCenterID, Equal<Required<CustomerProcessingCenterID.cCProcessingCenterID>>>>, OrderBy<Desc<CustomerProcessingCenterID.instanceID>>>.Select(graph, customer?.BAccountID, aRRegisterExt?.UsrCCProcessingCenterID ?? doc?.ProcessingCenterID);

				Fenrerix.Wrappers.MiteNo.Objects.Contact contact = null;
				// Makes a remote call to create a contact only when no customer processing-center
				// row exists.
				if (customerCCPID == null)
					contact = IxdeVoObj.fenrerixCon.CreateContact(IxdeVoObj.fenrerixCon.LocationID, customer.AcctCD, customer.AcctName);

				var myLocationID = _Settings.FirstOrDefault(x => x.DetailID == "LocationID");
				var myDevID = _Settings.FirstOrDefault(x => x.DetailID == "DevID");
				var myUserApiKey = _Settings.FirstOrDefault(x => x.DetailID == "UserApiKey");
				var myUserID = _Settings.FirstOrDefault(x => x.DetailID == "UserID");

				var ixdevoPaymentMethod = DalreLia.DACExt.IxdeVoFeatures.VCPPaymentMethod.PK.Find(graph, customerPaymentMethod?.PaymentMethodID ?? doc?.PaymentMethodID);
				var ixdevoPaymentMethodExt = ixdevoPaymentMethod?.GetExtension<VCPPaymentMethod>();

				var formData = new HostedFormData();
				// The "#,##0.00" format turns 1234.5 into "Charge Card for $1,234.50".
				formData.Caption = "Charge Card for $" + inputData.Amount.ToString("#,##0.00");
				formData.Url = this.HostedURL;
				formData.UseGetMethod = false; // posted, so the keys stay out of the address
				// ContactID uses the first non-null of: the customer payment method's profile, the
				// latest CustomerProcessingCenterID row, the input's customer profile, and the
				// newly created contact's id. ProcessingCenterID is always taken from the document
				// field, not from the extension override. mobileOK carries the OK callback URL as
				// UTF-8 Base64.
				formData.Parameters = new Dictionary<string, string>()
				{
					["CPID"] = customer.AcctCD + "CCPID",
					["ContactID"] = customerPaymentMethod?.CustomerCCPID ?? customerCCPID?.CustomerCCPID ?? inputData.CustomerData?.CustomerProfileID ?? contact.id,
					["LocationID"] = myLocationID?.Value,
					["DeveloperID"] = myDevID?.Value,
					["UserApiKey"] = myUserApiKey?.Value,
					["UserID"] = myUserID?.Value,
					["apiurl"] = _Settings.FirstOrDefault(x => x.DetailID == "ApiUrl").Value,
					["clcallback"] = this.CallBackURL,
					["PaymentMethodID"] = ixdevoPaymentMethod?.PaymentMethodID,
					["ProcessingCenterID"] = doc?.ProcessingCenterID,
					["Type"] = inputData.TranType.ToString(),
					["Amount"] = inputData.Amount.ToString(),
					["Currency"] = inputData.CuryID,
					["DocType"] = inputData.DocumentData.DocType,
					["DocRefNbr"] = inputData.DocumentData.DocRefNbr,
					["IsACH"] = (ixdevoPaymentMethodExt?.UsrVCPIsACH ?? false).ToString(), // set true, or false if card,
					["TranUID"] = inputData.TranUID.ToString(),
					["name"] = $"{customer.AcctCD}~{CleanString(customer.AcctName)}",
					["mobileOK"] = Convert.ToBase64String(Encoding.UTF8.GetBytes(ServiceOkCallbackUrl ?? "")),
				};
				// Adds billing address fields only for customers not flagged as cash customers who
				// have a default billing address. None of these keys is in the initial dictionary,
				// so Add does not collide.
				if (!(ixdevoSetCust?.UsrCashCustomer ?? false))
				{
					var address = PX.Objects.CR.Address.PK.Find(graph, customer.DefBillAddressID);
					if (address != null)
					{
						formData.Parameters.Add("address", address.AddressLine1);
						formData.Parameters.Add("city", address.City);
						formData.Parameters.Add("region", address.State);
						formData.Parameters.Add("postal", address.PostalCode);
						formData.Parameters.Add("country", address.CountryID);
					}
				}
				return formData;
			}
			return null;
        }
    }
}
