/*
 * Serves the framework's customer and payment profile operations against the gateway. Updating a
 * customer and listing all customers throw NotSupportedException; every other method makes one
 * call through a connection object built lazily from the constructor's settings. Gateway contacts
 * map to CustomerData and vaults to CreditCardData, with expiry dates carried as "MMyy" text. Card
 * type codes are turned into the framework's CCCardType plus a three-letter code, and holder names
 * are split on '~'.
 */
using PX.Data;
using PX.CCProcessingBase;
using PX.Objects.CA;
using PX.Objects.AR;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using PX.CCProcessingBase.Interfaces.V2;

//For Fenrerix Client
using Fenrerix.Wrappers.MiteNo;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class ProfileProcessor : PX.CCProcessingBase.Interfaces.V2.ICCProfileProcessor
    {
        /// <summary>
        /// Created on first read from a new CCProcessingCenterMaint graph and the stored settings,
        /// then kept for the life of this instance.
        /// </summary>
        StaticObjects IxdeVoObj
        {
            get
            {
                if (_IxdeVoObj == null)
                    this._IxdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
                return _IxdeVoObj;
            }
        }
        private StaticObjects _IxdeVoObj;

        private readonly IEnumerable<SettingsValue> _Settings;

        public ProfileProcessor(IEnumerable<SettingsValue> settings)
        {
            this._Settings = settings;
        }
        //ICCProfileProcessor:

        #region CUSTOMER PROFILE
        public void UpdateCustomerProfile(CustomerData customerData)
        {
            throw new NotSupportedException();
        }

        public void DeleteCustomerProfile(string customerProfileId)
        {
            // Removes the gateway contact with this id; nothing local is changed here.
            IxdeVoObj.fenrerixCon.DeleteContact(customerProfileId);
        }
        #endregion

        #region PAYMENT PROFILE
        public void UpdatePaymentProfile(string customerProfileId, CreditCardData cardData)
        {
            // Without an expiry date no update is sent at all; March 2027 is sent as "0327".
            if(cardData.CardExpirationDate.HasValue)
                IxdeVoObj.fenrerixCon.UpdateVaultCC(
                    cardData.PaymentProfileID, 
                    cardData.CardExpirationDate.Value.ToString("MMyy"), 
                    cardData.AddressData?.Address, 
                    cardData.AddressData?.City, 
                    cardData.AddressData?.State, 
                    cardData.AddressData?.PostalCode
            );
        }

        public void DeletePaymentProfile(string customerProfileId, string paymentProfileId)
        {
            // Only the vault id is used; the customer profile id is ignored.
            IxdeVoObj.fenrerixCon.DeleteVault(paymentProfileId);
        }
        #endregion

        public string CreateCustomerProfile(CustomerData customerData)
        {
            // CustomerCD and CustomerName fill the two name slots that ProfileCreator fills with
            // the first and last word of the account name; a null contact gives a null id.
            return IxdeVoObj.fenrerixCon.CreateContact(IxdeVoObj.fenrerixCon.LocationID, customerData.CustomerCD, customerData.CustomerName)?.id;
        }

        public CustomerData GetCustomerProfile(string customerProfileId)
        {
            CustomerData cdata = new CustomerData();
            Contact contact = IxdeVoObj.fenrerixCon.GetContact(customerProfileId);
            
            if (contact != null)
            {
                cdata.CustomerProfileID = contact.id;
                // Names are joined with '~', the same separator the vault readers below split on;
                // when both parts are empty the result is "~", since Trim removes only whitespace.
                cdata.CustomerName = $"{contact.first_name}~{contact.last_name}".Trim();

                return cdata;
            }

            // Null tells the caller no contact with this id was returned.
            return null;
        }

        public IEnumerable<CustomerData> GetAllCustomerProfiles()
        {
            throw new NotSupportedException();
        }

        public string CreatePaymentProfile(string customerProfileId, CreditCardData cardData)
        {
            // The card is stored in a vault of the contact customerProfileId, at the configured
            // location. The expiration date must have a value or this throws.
            AccountVault accountVault = IxdeVoObj.fenrerixCon.CreateVaultCC("", "cc", IxdeVoObj.fenrerixCon.LocationID, cardData.CardNumber, 
                cardData.CardExpirationDate.Value.ToString("MMyy"), customerProfileId);
            
            // A null vault turns into an empty string, not null.
            return accountVault?.id ?? "";
        }

        public CreditCardData GetPaymentProfile(string customerProfileId, string paymentProfileId)
        {
            // The vault is looked up by its id alone; customerProfileId is not used.
            AccountVault accountVault = IxdeVoObj.fenrerixCon.GetVault(paymentProfileId);

            if (accountVault != null)
            {
                CreditCardData cdata = new CreditCardData();

                // Example: "0545" parses as May 1945 and is shifted to May 2045; text that fails
                // to parse leaves the expiry date unset.
                if (DateTime.TryParseExact(accountVault?.exp_date, "MMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime dateExp))
                    cdata.CardExpirationDate = dateExp.Year < 2000 ? dateExp.AddYears(100) : dateExp; // "yy" reads 30-99 as 19xx

                cdata.PaymentProfileID = accountVault.id;
                cdata.CardType = "";

                // A null type falls through to the default branch, so any unrecognised code maps
                // to Other and "OTH".
                switch (accountVault.account_type ?? "")
                {
                    case "visa":
                        cdata.CardTypeCode = CCCardType.Visa;
                        cdata.CardType = "VIS";
                        break;
                    case "mc":
                        cdata.CardTypeCode = CCCardType.Mastercard;
                        cdata.CardType = "MSC";
                        break;
                    case "amex":
                        cdata.CardTypeCode = CCCardType.Amex;
                        cdata.CardType = "AME";
                        break;
                    case "disc":
                        cdata.CardTypeCode = CCCardType.Discover;
                        cdata.CardType = "DSC";
                        break;
                    default:
                        cdata.CardTypeCode = CCCardType.Other;
                        cdata.CardType = "OTH";
                        break;
                }
                // Only the last four digits are stored in the card number field.
                cdata.CardNumber = accountVault.last_four;

                cdata.AddressData = new AddressData
                {
                    Address = accountVault?.billing_address,
                    City = accountVault?.billing_city,
                    State = accountVault?.billing_state,
                    PostalCode = accountVault?.billing_zip,
                    FirstName = accountVault?.account_holder_name?.Split('~')?.FirstOrDefault(),
                    LastName = accountVault?.account_holder_name?.Split('~')?.LastOrDefault()
                };

                return cdata;
            }

            return null;
        }

        public IEnumerable<CreditCardData> GetAllPaymentProfiles(string customerProfileId)
        {
            List<CreditCardData> cards = new List<CreditCardData>();

            // A null result is treated as an empty list, so a customer with no vaults yields an
            // empty collection.
            var vaults = IxdeVoObj.fenrerixCon.GetVaults(customerProfileId);

            foreach (var cc in vaults ?? new List<AccountVault>())
            {
                CreditCardData cdata = new CreditCardData
                {
                    CardNumber = cc.last_four
                };

                // The same century shift as in GetPaymentProfile applies to each card.
                if (DateTime.TryParseExact(cc.exp_date, "MMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime dateExp))
                    cdata.CardExpirationDate = dateExp.Year < 2000 ? dateExp.AddYears(100) : dateExp; // "yy" reads 30-99 as 19xx

                cdata.PaymentProfileID = cc.id;

                cdata.AddressData = new AddressData
                {
                    Address = cc.billing_address,
                    City = cc.billing_city,
                    LastName = cc.account_holder_name?.Split('~')?.LastOrDefault(),
                    FirstName = cc.account_holder_name?.Split('~')?.FirstOrDefault(),
                    State = cc.billing_state,
                    PostalCode = cc.billing_zip
                };

                // The same type mapping as in GetPaymentProfile; the two switches must be changed
                // together.
                switch (cc.account_type ?? "")
                {
                    case "visa":
                        cdata.CardTypeCode = CCCardType.Visa;
                        cdata.CardType = "VIS";
                        break;
                    case "mc":
                        cdata.CardTypeCode = CCCardType.Mastercard;
                        cdata.CardType = "MSC";
                        break;
                    case "amex":
                        cdata.CardTypeCode = CCCardType.Amex;
                        cdata.CardType = "AME";
                        break;
                    case "disc":
                        cdata.CardTypeCode = CCCardType.Discover;
                        cdata.CardType = "DSC";
                        break;
                    default:
                        cdata.CardTypeCode = CCCardType.Other;
                        cdata.CardType = "OTH";
                        break;
                }

                cards.Add(cdata);
            }

            return cards;
        }
    }
}
