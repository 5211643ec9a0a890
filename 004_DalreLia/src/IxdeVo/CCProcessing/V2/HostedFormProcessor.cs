/*
 * Builds the HostedFormData that a hosted payment-entry page receives: an encoded credential
 * token, a caption, the page URL and a dictionary of named parameters describing merchant,
 * customer and, when editing, the stored profile. All three public methods read merchant ID, user
 * name, password and the verify flag from the lazily built IxdeVoObj, and read the CardConURL
 * entry straight from the settings given to the constructor. The page and callback URLs come from
 * the current HTTP request, so both are empty strings outside a web page request. The ACH mode is
 * read from the PXContext slot keyed "VCPPaymentMethodID", which this code never writes.
 */
using PX.CCProcessingBase.Interfaces.V2;
using PX.Common;
using PX.Data;
using PX.Objects.CA;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using DalreLia.CCProcessing.V2;

namespace IxdeVo.CCProcessing.V2
{
    /// <summary>
    /// CCHostedFormProcessor implement specific logic for working with hosted form
    /// </summary>
    public class HostedFormProcessor : ICCHostedFormProcessor
    {
        /// <summary>
        /// Cached result of CardConnect_V2_Initialize; built on first access of IxdeVoObj and
        /// reused for the life of this processor.
        /// </summary>
        private StaticObjects _IxdeVoObj;
        readonly IEnumerable<SettingsValue> _Settings;
        private StaticObjects IxdeVoObj
        {
            get
            {
                // A new CCProcessingCenterMaint graph is created only to run the processing-center
                // lookup; if the initializer returns null, the field stays null and every later
                // access calls it again.
                if (_IxdeVoObj == null)
                    _IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
                return _IxdeVoObj;
            }
        }

		public HostedFormProcessor(IEnumerable<SettingsValue> settings)
		{
			_Settings = settings;
		}

        private string CallBackURL
        {
            get
            {
                string result = string.Empty;
                var currentHandler = System.Web.HttpContext.Current?.CurrentHandler as System.Web.UI.Page;
                if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Request.UrlReferrer != null && currentHandler != null)
                    result = System.Web.HttpContext.Current.Request.UrlReferrer.GetLeftPart(System.UriPartial.Authority) + currentHandler.ResolveUrl("~/Frames/PaymentConnector.html");
                return result;
            }
        }

        private string HostedURL
        {
            get
            {
                string result = string.Empty;
                var currentHandler = System.Web.HttpContext.Current?.CurrentHandler as System.Web.UI.Page;
                // Same conditions and construction as CallBackURL, only with a different page
                // path.
                if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Request.UrlReferrer != null && currentHandler != null)
                    result = System.Web.HttpContext.Current.Request.UrlReferrer.GetLeftPart(System.UriPartial.Authority) + currentHandler.ResolveUrl("~/Frames/CardConnectToken.aspx");
                return result;
            }
        }

        /// <summary>
		/// A method return data for form creation 
		/// </summary>
        public HostedFormData GetDataForCreateForm(CustomerData customerData)
        {
            string customerProfileID = customerData.CustomerProfileID;
            // Base64 of "UserName:Password" using Encoding.Default, the Basic authentication
            // credential form; for example "u:p" becomes "dTpw".
            string CardConnTokenParams = Convert.ToBase64String(Encoding.Default.GetBytes(IxdeVoObj.cardCon.UserName + ":" + IxdeVoObj.cardCon.Password));
            bool isACH = PXContext.GetSlot<bool>("VCPPaymentMethodID");
            // The parameter keys go to the page at HostedURL as written; a dictionary initializer
            // throws ArgumentException on a repeated key, so each key may appear only once.
            var hostedFormData = new HostedFormData
            {
                Token = CardConnTokenParams,
                Caption = Messages.AddPayment,
                Url = HostedURL,
                Parameters = new Dictionary<string, string>
				{
					{"edit", "false"},
					{"profile", customerProfileID},
					{"merchid", IxdeVoObj.cardCon.MerchantId},
                    {"isACH", isACH.ToString() },
					{"name", customerData.CustomerName},
					{"email", customerData.Email},
					{"apiurl", _Settings.FirstOrDefault(x => x.DetailID == "CardConURL").Value},
					{"callback", CallBackURL},
					{"verify", IxdeVoObj.cardCon.Verify.ToString()},
				}
            };
            return hostedFormData;
        }

        /// <summary>
		/// A method return data for form creation 
		/// </summary>
        public HostedFormData GetDataForCreateForm(CustomerData customerData, AddressData addressData)
        {
            string customerProfileID = customerData.CustomerProfileID;
            string CardConnTokenParams = Convert.ToBase64String(Encoding.Default.GetBytes(IxdeVoObj.cardCon.UserName + ":" + IxdeVoObj.cardCon.Password));
            bool isACH = PXContext.GetSlot<bool>("VCPPaymentMethodID");
            var hostedFormData = new HostedFormData
            {
                Token = CardConnTokenParams,
                Caption = Messages.AddPayment,
                Url = HostedURL,
                Parameters = new Dictionary<string, string>
				{
					{"edit", "false"},
					{"profile", customerProfileID},
					{"merchid", IxdeVoObj.cardCon.MerchantId},
					{"name", customerData.CustomerName},
					{"email", customerData.Email},
                    {"isACH", isACH.ToString() },
					{"apiurl", _Settings.First(x => x.DetailID == "CardConURL").Value},
					{"callback", CallBackURL},
					{"verify", IxdeVoObj.cardCon.Verify.ToString()},
					{"address", addressData.Address},
					{"city", addressData.City},
					{"region", addressData.State},
					{"postal", addressData.PostalCode},
					{"country", addressData.Country }
				}
            };
            // Only ACH adds an expiry, fixed at month "12" of the current year plus nine; card
            // mode adds no expiry fields here.
            if (isACH)
            {
                hostedFormData.Parameters.Add("ExpYr", (DateTime.Now.Year + 9).ToString());
                hostedFormData.Parameters.Add("ExpMo", "12");
            }
            return hostedFormData;
        }

        /// <summary>
		/// A method return data for form editing 
		/// </summary>
        public HostedFormData GetDataForManageForm(CustomerData customerData, CreditCardData cardData)
        {
            string customerProfileID = customerData.CustomerProfileID;
            string CardConnTokenParams = Convert.ToBase64String(Encoding.Default.GetBytes(IxdeVoObj.cardCon.UserName + ":" + IxdeVoObj.cardCon.Password));
            bool isACH = PXContext.GetSlot<bool>("VCPPaymentMethodID");
            // When the card has no expiration date, it is fetched through
            // TransactionProcessor.GetExpDate and written back onto cardData, so the caller's
            // object is changed.
            if (!cardData.CardExpirationDate.HasValue)
                cardData.CardExpirationDate = TransactionProcessor.GetExpDate(IxdeVoObj, customerProfileID, cardData.PaymentProfileID);

            // A PaymentProfileID containing "~" is split into profile and account parts. For
            // "123~1", ProfileGet("123", "1") is called. For "7", which has no separator,
            // ProfileGet(customerProfileID, "7") is called.
            string[] ppid = cardData.PaymentProfileID.Split('~');
            var profileGet = IxdeVoObj.cardCon.ProfileGet(ppid.Count() < 2 ? customerProfileID : ppid.FirstOrDefault(), ppid.Last());
            // An empty token from ProfileGet is treated as a missing profile, and a PXException
            // stops the method before any form data is built.
            if (string.IsNullOrWhiteSpace(profileGet.token))
            {
                throw new PXException("Invalid Profile");
            }
            // Name, email and address come from the fetched profile, not from customerData, and
            // verify is forced to "false". The "0#" format pads the month to two digits, so 3
            // becomes "03". A date that is still null falls back to January 1901, giving "01" and
            // "1901". ACH uses "12" and the current year plus nine.
            var hostedFormData = new HostedFormData
            {
                Token = CardConnTokenParams,
                Caption = Messages.EditPayment,
                Url = HostedURL,
                Parameters = new Dictionary<string, string>
				{
					{"edit", "true"},
					{"profile", customerProfileID},
					{"merchid", IxdeVoObj.cardCon.MerchantId},
					{"name", profileGet.name},
					{"email", profileGet.email},
                    {"isACH", isACH.ToString() },
					{"apiurl", _Settings.First(x => x.DetailID == "CardConURL").Value},
					{"callback", CallBackURL},
					{"verify", "false"},
					{"PaymentProfileID", cardData.PaymentProfileID},
					{"ExpMo", (isACH ? 12 : (cardData.CardExpirationDate ?? new DateTime(1901, 1, 1)).Month).ToString("0#")},
					{"ExpYr", (isACH ? DateTime.Now.Year + 9 : (cardData.CardExpirationDate ?? new DateTime(1901, 1, 1)).Year).ToString()},
					{"MaskedCard", profileGet.token},
					{"address", profileGet.address},
					{"city", profileGet.city},
					{"region", profileGet.region},
					{"postal", profileGet.postal},
					{"country", profileGet.country},
				}
            };
            return hostedFormData;
        }
    }
}
