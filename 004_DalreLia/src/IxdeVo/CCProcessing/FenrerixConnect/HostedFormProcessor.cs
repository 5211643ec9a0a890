/*
 * Builds the parameters for a hosted payment form served from the site's own token page, both for
 * adding a new card or ACH account and for editing a stored one. Each request reads the connector
 * settings by detail ID and the customer profile ID. It takes an ACH flag from a PXContext slot
 * and adds a callback page URL. The edit path also creates the shared StaticObjects instance on
 * first use, fills in a missing expiration date through TransactionProcessor, and loads the stored
 * vault to prefill the holder name, masked number and billing address.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.CCProcessingBase;
using PX.Data;
using PX.Objects.CA;
using IxdeVo.CCProcessing.FenrerixConnect;
using System.Web.UI;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class HostedFormProcessor : ICCHostedFormProcessor
    {
        #region Members
        /// <summary>
        /// Cache behind IxdeVoObj; it stays null until the first access, so add-form requests never
        /// create it.
        /// </summary>
        private StaticObjects _IxdeVoObj;
        private readonly IEnumerable<SettingsValue> _Settings;
        private StaticObjects IxdeVoObj
        {
            get
            {
                // Built once per processor instance, with a new CCProcessingCenterMaint graph and
                // the settings given to the constructor; later reads reuse the same object.
                if (_IxdeVoObj == null)
                {
                    _IxdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
                }
                return _IxdeVoObj;
            }
        }
        #endregion

        /// <summary>
        /// Only keeps the settings; no graph or connection is created here.
        /// </summary>
        public HostedFormProcessor(IEnumerable<SettingsValue> settings)
        {
            this._Settings = settings;
        }

        /// <summary>
        /// Absolute URL of the callback page that the hosted form is given.
        /// </summary>
        private string CallBackURL
        {
            get
            {
                string CallBackLocationURL = string.Empty;
                // Without an HttpContext, a referrer, or a Page as the current handler, the
                // property returns an empty string, and the form parameter is empty.
                if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Request.UrlReferrer != null)
                    if (System.Web.HttpContext.Current?.CurrentHandler is System.Web.UI.Page PageObj)
                    {
                        // GetLeftPart(Authority) keeps only the scheme, host and port of the
                        // referring page. ResolveUrl then adds the application-relative path,
                        // including any virtual directory.
                        CallBackLocationURL = System.Web.HttpContext.Current.Request.UrlReferrer.GetLeftPart(System.UriPartial.Authority) + PageObj.ResolveUrl("~/Frames/PaymentConnector.html");
                    }
                return CallBackLocationURL;
            }
        }

        /// <summary>
        /// Same rules as CallBackURL, but pointing at the token page that hosts the form; it
        /// becomes the form's Url.
        /// </summary>
        private string HostedURL
        {
            get
            {
                string HostedLocationURL = string.Empty;
                if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Request.UrlReferrer != null)
                    if (System.Web.HttpContext.Current?.CurrentHandler is System.Web.UI.Page PageObj)
                    {
                        HostedLocationURL = System.Web.HttpContext.Current.Request.UrlReferrer.GetLeftPart(System.UriPartial.Authority) + PageObj.ResolveUrl("~/Frames/FenrerixConnectToken.aspx");
                    }
                return HostedLocationURL;
            }
        }


        /// <summary>
        /// "edit" is "false" to mark a new entry. The name is sent as customer CD and customer name
        /// joined by "~", for example "C001~Acme".
        /// </summary>
        public HostedFormData GetDataForCreateForm(CustomerData customerData)
        {
            string ContactID = customerData.CustomerProfileID;
            // True switches the form to ACH mode. In the other methods it also selects the fixed
            // expiration values.
            bool ACHmode = PX.Common.PXContext.GetSlot<bool>("VCPPaymentMethodID");

            HostedFormData data = new HostedFormData
            {
                Caption = Messages.AddPayment,
                Url = HostedURL,
                Parameters = new Dictionary<string, string>
                {
                    {"edit", "false"},
                    {"ContactID", ContactID },
                    {"LocationID", _Settings.FirstOrDefault(x=>x.DetailID == "LocationID").Value },
                    {"DeveloperID", _Settings.FirstOrDefault(x=>x.DetailID == "DevID").Value },
                    {"UserApiKey", _Settings.FirstOrDefault(x=>x.DetailID == "UserApiKey").Value },
                    {"UserID", _Settings.FirstOrDefault(x=>x.DetailID == "UserID").Value },
                    {"isACH", ACHmode.ToString() },
                    {"name", string.Format("{0}~{1}", customerData.CustomerCD, customerData.CustomerName)},
                    {"email", customerData.Email},
                    {"apiurl", _Settings.FirstOrDefault(x=>x.DetailID == "ApiUrl").Value },
                    {"callback", CallBackURL}
                }
            };
            return data;
        }

        /// <summary>
        /// Same as the overload above, plus billing address fields. Here a missing setting yields a
        /// null value through ?., not an exception.
        /// </summary>
        public HostedFormData GetDataForCreateForm(CustomerData customerData, AddressData addressData)
        {
            string ContactID = customerData.CustomerProfileID;
            bool ACHmode = PX.Common.PXContext.GetSlot<bool>("VCPPaymentMethodID");

            HostedFormData data = new HostedFormData
            {
                Caption = Messages.AddPayment,
                Url = HostedURL,
                Parameters = new Dictionary<string, string>
                {
                    {"edit", "false"},
                    {"ContactID", ContactID },
                    {"LocationID", _Settings.FirstOrDefault(x=>x.DetailID == "LocationID")?.Value },
                    {"DeveloperID", _Settings.FirstOrDefault(x=>x.DetailID == "DevID")?.Value },
                    {"UserApiKey", _Settings.FirstOrDefault(x=>x.DetailID == "UserApiKey")?.Value },
                    {"UserID", _Settings.FirstOrDefault(x=>x.DetailID == "UserID")?.Value },
                    {"name", string.Format("{0}~{1}", customerData.CustomerCD, customerData.CustomerName)},
                    {"email", customerData.Email},
                    {"isACH", ACHmode.ToString() },
                    {"apiurl", _Settings.FirstOrDefault(x=>x.DetailID == "ApiUrl")?.Value },
                    {"callback", CallBackURL},
                    {"address", addressData.Address},
                    {"city", addressData.City},
                    {"region", addressData.State},
                    {"postal", addressData.PostalCode},
                    {"country", addressData.Country }
                }
            };
            // ACH accounts get a fixed expiration of December, nine years past the current year;
            // in 2025 this gives ExpMo "12" and ExpYr "2034". Add works because neither key is in
            // the initializer.
            if (ACHmode)
            {
                data.Parameters.Add("ExpYr", (DateTime.Now.Year + 9).ToString());
                data.Parameters.Add("ExpMo", "12");
            }
            return data;
        }

        /// <summary>
        /// Prefills the edit form from the stored vault, so the card number is shown only as a
        /// masked value.
        /// </summary>
        public HostedFormData GetDataForManageForm(CustomerData customerData, CreditCardData cardData)
        {
            string ContactID = customerData.CustomerProfileID;
            bool ACHmode = PX.Common.PXContext.GetSlot<bool>("VCPPaymentMethodID");
            AccountVault vault;

            // The looked-up date is written back into cardData, and this call forces IxdeVoObj to
            // be created.
            if (cardData.CardExpirationDate == null)
                cardData.CardExpirationDate = TransactionProcessor.GetExpDate(IxdeVoObj, ContactID, cardData.PaymentProfileID);

            // The vault is fetched by PaymentProfileID; if none is found, a PXException is thrown
            // and no form data is returned.
            vault = IxdeVoObj.fenrerixCon.GetVault(cardData.PaymentProfileID);

            if (vault == null)
            {
                throw new PXException("Invalid Profile");
            }
            else
            {
                // "edit" is "true" and PaymentProfileID identifies the record to update. For
                // cards, the month is formatted with "0#" to two digits, so March gives "03". A
                // missing date falls back to 1 January 1901, giving "01" and "1901". MaskedCard
                // joins the first six and last four digits around "xxxxxx".
                HostedFormData data = new HostedFormData
                {
                    Caption = Messages.EditPayment,
                    Url = HostedURL,
                    Parameters = new Dictionary<string, string>
                    {
                        {"edit", "true"},
                        {"ContactID", ContactID },
                        {"LocationID", _Settings.FirstOrDefault(x=>x.DetailID == "LocationID").Value },
                        {"DeveloperID", _Settings.FirstOrDefault(x=>x.DetailID == "DevID").Value },
                        {"UserApiKey", _Settings.FirstOrDefault(x=>x.DetailID == "UserApiKey").Value },
                        {"UserID", _Settings.FirstOrDefault(x=>x.DetailID == "UserID").Value },
                        {"name", vault.account_holder_name},
                        {"isACH", ACHmode.ToString() },
                        {"apiurl", _Settings.FirstOrDefault(x=>x.DetailID == "ApiUrl").Value },
                        {"callback", CallBackURL},
                        {"PaymentProfileID", cardData.PaymentProfileID},
                        {"ExpMo", ACHmode ? "12" : (cardData.CardExpirationDate ?? new DateTime(1901, 1, 1)).Month.ToString("0#")},
                        {"ExpYr", ACHmode ? (DateTime.Now.Year + 9).ToString() : (cardData.CardExpirationDate ?? new DateTime(1901, 1, 1)).Year.ToString()},
                        {"MaskedCard", string.Format("{0}xxxxxx{1}", vault.first_six, vault.last_four)},
                        {"address", vault.billing_address},
                        {"city", vault.billing_city},
                        {"region", vault.billing_state},
                        {"postal", vault.billing_zip}
                    }
                };
                return data;
            }
        }
    }
}
