/*
 * Handles customer and payment profiles on the CardConnect gateway for the processing framework's
 * profile interface, creating, reading, updating and deleting them through a lazily built gateway
 * wrapper. Payment profile ids travel as "profileid~acctid", and gateway calls take only the part
 * after the last '~'. CreatePaymentProfile may first run a zero-amount authorization as card
 * verification. After a successful create, it deletes the account "1" under the profile.
 * GetPaymentProfile also accepts Base64-encoded card data in place of an id and creates the
 * payment profile before reading it back.
 */
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;

namespace IxdeVo.CCProcessing.V2
{
    public class ProfileProcessor : ICCProfileProcessor
    {
        /// <summary>
        /// Cached gateway wrapper, created on the first read of IxdeVoObj and reused afterwards.
        /// </summary>
        StaticObjects _IxdeVoObj;

        readonly IEnumerable<SettingsValue> _Settings;
        /// <summary>
        /// Builds the wrapper once per object from a new CCProcessingCenterMaint graph and the
        /// constructor's settings.
        /// </summary>
        StaticObjects IxdeVoObj
        {
            get
            {
                if(_IxdeVoObj == null)
                {
                    _IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(),_Settings);
                }
                return _IxdeVoObj;
            }
        }

        /// <summary>
        /// Initializes a profile processor
        /// </summary>
        /// <param name="settings"></param>
        public ProfileProcessor(IEnumerable<SettingsValue> settings)
        {
            _Settings = settings;
        }

        public void UpdateCustomerProfile(CustomerData customerData)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// An empty account id is passed here, unlike DeletePaymentProfile, which names one
        /// account.
        /// </summary>
        public void DeleteCustomerProfile(string customerProfileId)
        {
            IxdeVoObj.cardCon.ProfileDelete(customerProfileId, "");
        }

        public void UpdatePaymentProfile(string customerProfileId, CreditCardData cardData)
        {
            // Errors, the gateway's refusal among them, are traced and passed on to the caller.
            PXTrace.WriteInformation("UpdatePMI");
            try
            {
                // CardExpirationDate.Value throws when no date is given, and the catch below
                // traces and rethrows that. The expiry is sent as "MMyy", so March 2027 becomes
                // "0327".
                Dictionary<String, string> paymentMethodData = new Dictionary<String, string>
                {
                    {"expiry", cardData.CardExpirationDate.Value.ToString("MMyy") },
                    {"account",cardData.CardNumber },
                    { "address", cardData.AddressData.Address },
                    { "city", cardData.AddressData.City },
                    { "region", cardData.AddressData.State },
                    { "country", cardData.AddressData.Country },
                    { "postal", cardData.AddressData.PostalCode }
                };
                // Only the account part is sent: "111~2" gives "2", and an id without '~' is used
                // whole.
                string profileId = cardData.PaymentProfileID.Split('~').Last();
                ProfileResponse updateprofile = IxdeVoObj.cardCon.Profile(customerProfileId, profileId, paymentMethodData);
                // Any status other than "A", or no response at all, becomes a PXException carrying
                // the gateway's text or the NoResponse message.
                if (updateprofile?.respstat != "A")
                    throw new PXException(updateprofile?.resptext ?? DalreLia.Descriptor.VCMessages.NoResponse);
            }
            catch(Exception e)
            {
                PXTrace.WriteError(e); 
                throw;
            }
        }

        public void DeletePaymentProfile(string customerProfileId, string paymentProfileId)
        {
            // Uses the same id handling as UpdatePaymentProfile: only the text after the last '~'
            // is sent as the account.
            IxdeVoObj.cardCon.ProfileDelete(customerProfileId, paymentProfileId.Split('~').Last());
        }
        /// <summary>
        /// Creates a customer profile
        /// </summary>
        /// <param name="customerData"></param>
        /// <returns></returns>
        public string CreateCustomerProfile(CustomerData customerData)
        {
            // The customer is found by acctCD using the text after the last '_' of CustomerCD; a
            // null CustomerCD gives a null key.
            CustomerPaymentMethodMaint graph = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            Customer customer = PXSelectBase<Customer, PXSelect<Customer, Where<Customer.acctCD, Equal<Required<Customer.acctCD>>>>.Config>.Select(graph, new object[]
                {
                    customerData.CustomerCD?.Split('_')?.Last()
                });

            // First throws if no MerchantId setting exists. The processing center detail is then
            // matched on the Base64 of the merchant id's UTF-16 bytes, and ProcessingCenterID
            // stays null when nothing matches.
            var merchantId = _Settings.First(x => x.DetailID == "MerchantId").Value;
            var processingCenterID = GraphHelper.RowCast<CCProcessingCenterDetail>(PXSelectBase<CCProcessingCenterDetail, PXSelect<CCProcessingCenterDetail, Where<CCProcessingCenterDetail.detailID, Equal<Required<CCProcessingCenterDetail.detailID>>, And<CCProcessingCenterDetail.value, Equal<Required< CCProcessingCenterDetail.value>>>>>.Config>.Select(graph, new object[]
            {
                "MerchantId",
                Convert.ToBase64String(Encoding.Unicode.GetBytes(merchantId))
            })).FirstOrDefault<CCProcessingCenterDetail>()?.ProcessingCenterID;

            PXTrace.WriteInformation("CreateCustomer");
           
            // A blank name is replaced by the customer's account name, or by a random GUID when no
            // customer or account name is found. The replacement is written back into customerData
            // itself.
            if (String.IsNullOrWhiteSpace(customerData.CustomerName))
            {
                customerData.CustomerName = customer?.AcctName ?? Guid.NewGuid().ToString();
            }
            Dictionary<string, string> customerDataDict = new Dictionary<string, string>();
            customerDataDict.Add("name", customerData.CustomerName);
            customerDataDict.Add("Email", customerData.Email);
            int? profileCount = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.ProfileCount(graph, customer?.BAccountID, processingCenterID);
            ProfileResponse response = IxdeVoObj.cardCon.Profile("", "", customerDataDict, profileCount);
            if (response != null && response.profileid != null)
                return response.profileid;
            else
            {
                // The wrapper's Error text is traced before the generic NoResponse exception is
                // thrown, because the exception carries no gateway detail.
                PXTrace.WriteInformation(IxdeVoObj.cardCon.Error);
                throw new PXException(DalreLia.Descriptor.VCMessages.NoResponse);
            }
        }



        /// <summary>
        /// Pulls and returns the CustomerData object for a customerProfileid
        /// </summary>
        /// <param name="customerProfileId">profile id to lookup</param>
        /// <returns></returns>
        public CustomerData GetCustomerProfile(string customerProfileId)
        {
            CustomerData prof = new CustomerData();
            // Only the profile id and name are copied; a null response returns null rather than an
            // empty CustomerData.
            ProfileGetResponse getProf = IxdeVoObj.cardCon.ProfileGet(customerProfileId, "");
            if (getProf != null)
            {
                prof.CustomerProfileID = getProf.profileid;
                prof.CustomerName = getProf.name;

                return prof;
            }
            else
                return null;
        }

        public IEnumerable<CustomerData> GetAllCustomerProfiles()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// https://developer.cardconnect.com/reference/get-userecheck
        /// </summary>
        /// <param name="Params"></param>
        /// <returns></returns>
        bool VerifyAccount(Dictionary<string, string> Params)
        {
            // Returns true without contacting the gateway when the wrapper's Verify flag is off.
            // Otherwise it authorizes amount "0" with the account and expiry from Params and
            // succeeds only on status "A"; a missing response or empty status counts as failure.
            if (IxdeVoObj.cardCon.Verify)
            {
                CardConnectResponse response = IxdeVoObj.cardCon.Authorize(Params.FirstOrDefault(v => v.Key == "account").Value, Params.FirstOrDefault(v => v.Key == "expiry").Value, "0", "", Params);
                if (response != null && !String.IsNullOrEmpty(response.respstat))
                    return response.respstat == "A";
                else
                    return false;
            }
            else
                return true;
        }

        public string CreatePaymentProfile(string customerProfileId, CreditCardData cardData)
        {
            PXTrace.WriteInformation("CreatePMI");
            try
            {
                Dictionary<String, string> paymentMethodData = new Dictionary<String, string>();
                // Without an expiration date, the method throws "Invalid Expiration Date" before
                // any gateway call.
                if (cardData.CardExpirationDate != null)
                {
                    paymentMethodData.Add("expiry", cardData.CardExpirationDate.Value.ToString("MMyy"));
                    paymentMethodData.Add("account", cardData.CardNumber);
                    paymentMethodData.Add("address", cardData.AddressData.Address);
                    paymentMethodData.Add("city", cardData.AddressData.City);
                    paymentMethodData.Add("region", cardData.AddressData.State);
                    paymentMethodData.Add("country", cardData.AddressData.Country);
                    paymentMethodData.Add("postal", cardData.AddressData.PostalCode);
                    // The name joins first and last name with a space, so two blank parts give a
                    // single space.
                    paymentMethodData.Add("name", $"{cardData.AddressData.FirstName} {cardData.AddressData.LastName}");
                    paymentMethodData.Add("Email", cardData.AddressData.Email);
                    // A failed verification returns "" without creating anything, so the caller
                    // gets an empty id rather than an exception.
                    if (VerifyAccount(paymentMethodData))
                    {
                        ProfileResponse updateprofile = IxdeVoObj.cardCon.Profile(customerProfileId, "", paymentMethodData);
                        if (updateprofile?.respstat != "A")
                            throw new PXException(updateprofile?.resptext ?? DalreLia.Descriptor.VCMessages.NoResponse);
                        // Cleanup failures are only traced, so the new account id is still
                        // returned even if removing account "1" fails.
                        try
                        {
                            DeleteTempPMI(customerProfileId);
                        }
                        catch(Exception e)
                        {
                            PXTrace.WriteInformation(e.ToString());
                        }
                        // Returns just the account id, not "profileid~acctid".
                        return updateprofile.acctid;
                    }
                    return "";
                }
                else
                    throw new PXException("Invalid Expiration Date");
            }
            catch (Exception e)
            {
                PXTrace.WriteError(e);
                throw;
            }
        }

        /// <summary>
        /// Removes account "1" under the profile and traces the outcome; a refused or missing
        /// response is traced but never thrown.
        /// </summary>
        private void DeleteTempPMI(string customerProfileId)
        {
            PXTrace.WriteInformation("DeletePaymentMethod");
            ProfileResponse deleteResponse = IxdeVoObj.cardCon.ProfileDelete(customerProfileId, "1");
            PXTrace.WriteInformation("Response: " + deleteResponse?.ToString());
            if (deleteResponse == null || deleteResponse.respstat != "A")
                PXTrace.WriteInformation("DeletePaymentMethod Unsuccessful");
            else
                PXTrace.WriteInformation("DeletePaymentMethod Successful");
        }

        /// <summary>
        /// Gets the PaymentProfile from the Customer, creating it first when encoded card data is passed in place of an id
        /// </summary>
        /// <param name="customerProfileId"></param>
        /// <param name="paymentProfileId"></param>
        /// <returns></returns>
        public CreditCardData GetPaymentProfile(string customerProfileId, string paymentProfileId)
        {
            // An id that is neither all digits nor contains '~' is read as Base64 card data. It is
            // decoded with the default encoding and split on ':', giving the card number first and
            // the "MMyy" expiry second.
            if(!String.IsNullOrWhiteSpace(paymentProfileId) && 
                (paymentProfileId.All(char.IsDigit) == false && paymentProfileId.Contains("~") == false))
            {
                string[] split = Encoding.Default.GetString(Convert.FromBase64String(paymentProfileId)).Split(':');
                CreditCardData cardCreate = new CreditCardData
                {
                    CardNumber = split[0],
                    AddressData = new AddressData
                    {
                        Address = "",
                        City = "",
                        Country = "",
                        Email = "",
                        Fax = "",
                        FirstName = "",
                        LastName = "",
                        Phone = "",
                        PostalCode = "",
                        State = ""
                    },
                };
                DateTime expdate;
                // For example, an expiry "0135" parses to January 1935 and becomes January 2035.
                // An unparsable expiry leaves the date null, so CreatePaymentProfile throws.
                if (DateTime.TryParseExact(split[1], "MMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out expdate))
                {
                    cardCreate.CardExpirationDate = expdate.Year < 2000 ? expdate.AddYears(100) : expdate; // "yy" reads 30-99 as 19xx
                }
                // The new account id replaces the encoded data, so the lookup below reads the
                // profile just created.
                paymentProfileId = CreatePaymentProfile(customerProfileId, cardCreate);
            }
            // A null response still produces a card: its PaymentProfileID then ends in "~", its
            // number falls back to "0000" and its type to Other.
            ProfileGetResponse getProf = IxdeVoObj.cardCon.ProfileGet(customerProfileId, paymentProfileId.Split('~').Last());

            CreditCardData card = new CreditCardData();

            DateTime expiryDate;
            if (DateTime.TryParseExact(getProf?.expiry, "MMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out expiryDate))
            {
                card.CardExpirationDate = expiryDate.Year < 2000 ? expiryDate.AddYears(100) : expiryDate; // "yy" reads 30-99 as 19xx
            }
            // Rebuilt as "customerProfileId~acctid", so "111" and "2" give "111~2".
            card.PaymentProfileID = customerProfileId + "~" + getProf?.acctid;

            // The card type comes from the token's second character, so a '4' there maps to Visa
            // and "VIS". A missing token uses '0', which falls to Other.
            switch(getProf?.token?[1] ?? '0')
            {
                case '4':
                    card.CardTypeCode = CCCardType.Visa;
                    card.CardType = "VIS";
                    break;
                case '5':
                    card.CardTypeCode = CCCardType.MasterCard;
                    card.CardType = "MSC";
                    break;
                case '3':
                    card.CardTypeCode = CCCardType.AmericanExpress;
                    card.CardType = "AME";
                    break;
                case '6':
                    card.CardTypeCode = CCCardType.Discover;
                    card.CardType = "DIS";
                    break;
                default:
                    card.CardTypeCode = CCCardType.Other;
                    card.CardType = "";
                    break;
            }

            // Takes four characters starting at index 12, which for a 16-character token are the
            // last four.
            card.CardNumber = getProf?.token?.Substring(12, 4) ?? "0000";

            // The gateway's single name field is stored as LastName; the other address fields map
            // one to one.
            card.AddressData = new AddressData
            {
                Address = getProf?.address,
                City = getProf?.city,
                Country = getProf?.country,
                State = getProf?.region,
                PostalCode = getProf?.postal,
                LastName = getProf?.name,
                
            };
           

            return card;
        }

        public IEnumerable<CreditCardData> GetAllPaymentProfiles(string customerProfileId)
        {
            List<CreditCardData> retVal = new List<CreditCardData>();
            ProfileGetAllResponse getAll = IxdeVoObj.cardCon.ProfileGetAll(customerProfileId);
            // A null list from the gateway yields an empty result.
            foreach (var item in getAll ?? new List<ProfileGetResponse>())
            {
                // Entries with an account id other than "1" become cards through
                // GetPaymentProfile. An all-digit account id skips that method's create branch.
                if (!String.IsNullOrWhiteSpace(item?.acctid) && item.acctid != "1")
                {
                    CreditCardData card = GetPaymentProfile(item.profileid, item.acctid);

                    retVal.Add(card);
                }
                else if(getAll.Count > 1)
                {
                    // An entry with a blank account id or id "1" triggers deleting account "1"
                    // only when the profile lists more than one entry. This can run once per such
                    // entry.
                    IxdeVoObj.cardCon.ProfileDelete(customerProfileId,"1");
                }
            }
            return retVal;
        }


    }
}
