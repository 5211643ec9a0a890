/*
 * Turns a card transaction into a stored customer and payment profile pair on the CardConnect
 * gateway, reusing ids already on the customer's records where it can.
 * GetOrCreatePaymentProfileFromTransaction reads the card details from a transaction inquiry. It
 * then tries to match an existing profile, first by the passed customer profile id and then by the
 * stored card token. It calls the gateway to create a customer profile, a payment profile, or both
 * only for what is still blank. The gateway wrapper is built lazily from the settings given to the
 * constructor.
 */
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.CA;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using DalreLia;
using static IxdeVo.CCProcessing.V2.ProfileProcessor;

namespace IxdeVo.CCProcessing.V2
{
    public class ProfileCreator : ICCProfileCreator
    {
        /// <summary>
        /// Cached gateway wrapper; stays null until IxdeVoObj is first read.
        /// </summary>
        StaticObjects _IxdeVoObj;

        readonly IEnumerable<SettingsValue> _Settings;
        /// <summary>
        /// Builds the wrapper on first access from a new CCProcessingCenterMaint graph and the
        /// constructor's settings, then returns the same instance for every later call on this
        /// object.
        /// </summary>
        StaticObjects IxdeVoObj
        {
            get
            {
                if (_IxdeVoObj == null)
                {
                    _IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
                }
                return _IxdeVoObj;
            }
        }

        public ProfileCreator(IEnumerable<SettingsValue> settings)
        {
            _Settings = settings;
        }

        /// <summary>
        /// PaymentProfileId is returned in the form "profileid~acctid". If the card has no expiry
        /// and no stored match is found, the TranProfile can come back with a null
        /// PaymentProfileId.
        /// </summary>
        public TranProfile GetOrCreatePaymentProfileFromTransaction(string transactionId, CreateTranPaymentProfileParams cParams)
        {
            
            TranProfile Ret = new TranProfile
            {
                CustomerProfileId = cParams.PCCustomerId
            };
            // The inquiry response supplies the profile id, account id, token, name and expiry
            // that every later branch uses.
            CardConnectResponse cardResponse = IxdeVoObj.cardCon.Inquire(transactionId);
            PX.Objects.AR.CustomerMaint graph =  PXGraph.CreateInstance<PX.Objects.AR.CustomerMaint>();
            // Only the text after the last '_' of LocalCustomerId is used as the customer key, so
            // "ABC_C001" looks up "C001"; an id without '_' is used whole.
            PX.Objects.AR.Customer customer = PX.Objects.AR.Customer.UK.Find(graph, cParams.LocalCustomerId.Split('_').Last());
            DalreLia.DACExt.IxdeVoDoNotStoreCard.VCPCustomerDNSCExt CurrentCustomerDNSCExt = customer?.GetExtension<DalreLia.DACExt.IxdeVoDoNotStoreCard.VCPCustomerDNSCExt>();
            // The passed customer profile id is kept only if the payment method carrying that
            // CCPID has this customer's BAccountID and the inquiry reports a profile id. In that
            // case the inquiry's ids replace it; otherwise both ids are cleared so the later steps
            // rebuild them.
            if (!String.IsNullOrWhiteSpace(Ret.CustomerProfileId) && customer != null)
            {
                PX.Objects.AR.CustomerPaymentMethod customerPaymentMethod = PXSelectBase<PX.Objects.AR.CustomerPaymentMethod,PXSelect<PX.Objects.AR.CustomerPaymentMethod, Where<PX.Objects.AR.CustomerPaymentMethod.customerCCPID, Equal<Required<PX.Objects.AR.CustomerPaymentMethod.customerCCPID >>>>.Config>.Select(graph, cParams.PCCustomerId);
                if (customerPaymentMethod?.BAccountID == customer.BAccountID && !String.IsNullOrWhiteSpace(cardResponse.profileid))
                {
                    Ret.CustomerProfileId = cardResponse.profileid;
                    Ret.PaymentProfileId = cardResponse.profileid + "~" + cardResponse.acctid;
                }
                else
                {
                    Ret.CustomerProfileId = null;
                    Ret.PaymentProfileId = null;
                }
            }
            // Skipped when the customer's do-not-store flag is true; a missing customer or
            // extension counts as not set, so the token search still runs.
            if (CurrentCustomerDNSCExt?.UsrDoNotStoreCreditCard != true)
            {
                // The processing center is found by the MerchantId setting. The stored payment
                // method is then matched on that center, the scope's payment method, the customer
                // and the card token.
                var merchantId = _Settings.FirstOrDefault(x => x.DetailID == "MerchantId")?.Value;
                var processingCenter = DalreLia.DACExt.IxdeVoFeatures.VCPCCProcessingCenter.UK.Find(graph,merchantId);
                var PaymentProfileSearch = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.TK.Find(
                    graph,
                    processingCenter?.ProcessingCenterID,
                    DalreLia.Scopes.VCPPaymentMethodScope.GetPaymentMethod(),
                    customer?.BAccountID, 
                    cardResponse.token);
                if (PaymentProfileSearch != null)
                {
                    Ret.CustomerProfileId = PaymentProfileSearch.CustomerCCPID;
                    PX.Objects.AR.CustomerPaymentMethodDetail ccpidDetail = PX.Objects.AR.CustomerPaymentMethodDetail.PK.Find(graph, PaymentProfileSearch.PMInstanceID, PaymentProfileSearch.PaymentMethodID, "CCPID");
                    if(ccpidDetail != null)
                    {
                        // A CCPID value such as "111~2" yields CustomerProfileId "111" and
                        // PaymentProfileId "111~2". A value without '~' keeps the record's
                        // CustomerCCPID and uses the value whole as the payment profile id.
                        var split = ccpidDetail.Value.Split('~');
                        if(split.Count() > 1)
                        {
                            Ret.CustomerProfileId = split.First();
                        }
                        Ret.PaymentProfileId = ccpidDetail.Value;
                    }
                }
            }
            // Finds the processing center whose stored MerchantId equals the Base64 of the
            // wrapper's merchant id as UTF-16 bytes; its ProcessingCenterID feeds the ProfileCount
            // calls below.
            CCProcessingCenterDetail processingCenterDetail = PXSelectBase<CCProcessingCenterDetail, PXSelect< CCProcessingCenterDetail, Where<CCProcessingCenterDetail.detailID, Equal<Required< CCProcessingCenterDetail.detailID>>, And< CCProcessingCenterDetail.value,Equal<Required< CCProcessingCenterDetail.value>>>>>.Config>.Select(graph, new object[]
            {
                "MerchantId",
                Convert.ToBase64String(Encoding.Unicode.GetBytes(IxdeVoObj.cardCon.MerchantId))
            });
            if (String.IsNullOrWhiteSpace(Ret.CustomerProfileId) || String.IsNullOrWhiteSpace(Ret.PaymentProfileId))
            {
                // A blank PCCustomerId forces a new customer profile even when the token search
                // above already supplied one.
                if (String.IsNullOrWhiteSpace(cParams.PCCustomerId) || String.IsNullOrWhiteSpace(Ret.CustomerProfileId))
                {
                    //Create Profile
                    PXTrace.WriteInformation("CreateCustomer");

                    // Only the card holder name from the inquiry is sent; Email is always empty
                    // here.
                    Dictionary<string, string> customerData = new Dictionary<string, string>
                    {
                        { "name", cardResponse.name ?? ""},
                        { "Email", "" }
                    };
                    int? profileCount = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.ProfileCount(graph, customer?.BAccountID, processingCenterDetail.ProcessingCenterID);
                    ProfileResponse cardCreateProfile = IxdeVoObj.cardCon.Profile("", "", customerData, profileCount);
                    if (cardCreateProfile != null && cardCreateProfile.profileid != null)
                    {
                        Ret.CustomerProfileId = cardCreateProfile.profileid;
                    }
                    else
                    {
                        // A missing response or profile id aborts the whole call, so no partial
                        // TranProfile is returned.
                        throw new PXException(DalreLia.Descriptor.VCMessages.NoResponse);
                    }
                }
                if (!String.IsNullOrWhiteSpace(Ret.CustomerProfileId) && String.IsNullOrWhiteSpace(Ret.PaymentProfileId))
                {
                    //Create Payment Profile
                    Dictionary<String, string> paymentMethodData = new Dictionary<String, string>();
                    // Without an expiry from the inquiry, no payment profile is created and
                    // PaymentProfileId stays blank.
                    if (cardResponse.expiry != null)
                    {
                        // The name falls back from the customer's account name to the card holder
                        // name to a random GUID, so the entry is never null.
                        paymentMethodData.Add(
                            "name", 
                            customer?.AcctName ??
                            cardResponse.name ??
                            Guid.NewGuid().ToString()
                            );
                        paymentMethodData.Add("expiry", cardResponse.expiry);
                        paymentMethodData.Add("account", cardResponse.token);

                        int? profileCount = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.ProfileCount(graph, customer?.BAccountID, processingCenterDetail.ProcessingCenterID);

                        ProfileResponse updateprofile = IxdeVoObj.cardCon.Profile(Ret.CustomerProfileId, "", paymentMethodData, profileCount);
                        if (updateprofile == null)
                            throw new PXException(DalreLia.Descriptor.VCMessages.NoResponse);
                        // Both ids are taken from the gateway's answer, so the customer profile id
                        // can change here if the gateway returns a different one.
                        Ret.CustomerProfileId = updateprofile.profileid;
                        Ret.PaymentProfileId = updateprofile.profileid + "~" + updateprofile.acctid;
                    }

                }
            }


            return Ret;
        }
    }
}
