/*
 * Turns a processed gateway transaction into a stored customer and payment profile pair for the
 * credit card processing framework. The method first tries to reuse the contact and vault that the
 * transaction already carries. It does that only when the local payment method with the given
 * customer profile id belongs to the same customer. Otherwise it creates a contact from the
 * customer's account name, then a vault from the transaction. All gateway calls go through one
 * connection object, built on first use from the settings given to the constructor.
 */
using PX.Data;
using PX.CCProcessingBase;
using PX.Objects.CA;
using PX.Objects.AR;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using PX.CCProcessingBase.Interfaces.V2;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
//For Fenrerix Client
using Fenrerix.Wrappers.MiteNo;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class ProfileCreator : PX.CCProcessingBase.Interfaces.V2.ICCProfileCreator
    {
        /// <summary>
        /// Built once per instance on first read, from a new CCProcessingCenterMaint graph and the
        /// constructor's settings; later reads return the same object.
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

        public ProfileCreator(IEnumerable<SettingsValue> settings)
        {
            this._Settings = settings;
        }

        public TranProfile GetOrCreatePaymentProfileFromTransaction(string transactionId, CreateTranPaymentProfileParams cParams)
        {
            // Starts from the caller's customer profile id, which later steps may replace or
            // clear.
            TranProfile tranProfile = new TranProfile
            {
                CustomerProfileId = cParams.PCCustomerId
            };

            //Get Transaction
            Transaction tran = IxdeVoObj.fenrerixCon.RunInquiry(transactionId);

            //Check for CCP customer
            CustomerMaint customerMaint = PXGraph.CreateInstance<CustomerMaint>();
            // The local id is split on '_' and only the last piece is looked up, so "X_C00012"
            // searches for "C00012".
            Customer customer = Customer.UK.Find(customerMaint, cParams.LocalCustomerId.Split('_').Last());

            if (!string.IsNullOrWhiteSpace(tranProfile.CustomerProfileId) && customer != null)
            {
                CustomerPaymentMethod cpm = PXSelect<CustomerPaymentMethod, Where<CustomerPaymentMethod.customerCCPID,
                    Equal<Required<CustomerPaymentMethod.customerCCPID>>>>.Select(customerMaint, cParams.PCCustomerId);
                // A null cpm makes this false, so both ids are cleared and new gateway objects get
                // created below.
                bool shouldReset = cpm?.BAccountID == customer.BAccountID && !string.IsNullOrWhiteSpace(tran.contact_id);

                //No need to create new profiles
                if (shouldReset)
                {
                    tranProfile.CustomerProfileId = tran.contact_id;
                    tranProfile.PaymentProfileId = tran.account_vault_id;
                }
                else
                {
                    tranProfile.CustomerProfileId = null;
                    tranProfile.PaymentProfileId = null;
                }
            }

            CCProcessingCenterDetail ccPC = PXResultset<CCProcessingCenterDetail>.From<PXSelect<CCProcessingCenterDetail,
                Where<CCProcessingCenterDetail.detailID, Equal<Required<CCProcessingCenterDetail.detailID>>,
                    And<CCProcessingCenterDetail.value, Equal<Required<CCProcessingCenterDetail.value>>>>>>
                    .Select(customerMaint, "LocationID", Convert.ToBase64String(Encoding.Unicode.GetBytes(IxdeVoObj.fenrerixCon.LocationID)));

            // Runs when either id is still blank; if both are set, the reused pair is returned
            // unchanged.
            if (string.IsNullOrWhiteSpace(tranProfile.CustomerProfileId) || string.IsNullOrWhiteSpace(tranProfile.PaymentProfileId))
            {

                // Example: with PCCustomerId set and no matching customer, the reset block is
                // skipped, the customer id stays and only a vault is created below.
                if (string.IsNullOrWhiteSpace(cParams.PCCustomerId) || string.IsNullOrWhiteSpace(tranProfile.CustomerProfileId))
                {
                    //Creating a contact in the gateway
                    Contact contact = IxdeVoObj.fenrerixCon.CreateContact(IxdeVoObj.fenrerixCon.LocationID, customer?.AcctName.Split(' ').FirstOrDefault(),
                        customer?.AcctName.Split(' ').LastOrDefault());

                    if (contact != null && contact.id != null)
                    {
                        tranProfile.CustomerProfileId = contact.id;
                    }
                    else
                    {
                        // A missing contact or id aborts the whole call before any vault is
                        // created.
                        throw new PXException(DalreLia.Descriptor.VCMessages.NoResponse);
                    }

                }

                if (!string.IsNullOrWhiteSpace(tranProfile.CustomerProfileId) && string.IsNullOrWhiteSpace(tranProfile.PaymentProfileId))
                {
                    //Creating a profile from the tranId Response Back

                    tran = IxdeVoObj.fenrerixCon.RunInquiry(transactionId);

                    // The transaction is fetched again so the vault uses its current payment
                    // method and location.
                    AccountVault accountVault = IxdeVoObj.fenrerixCon.CreateVaultFromTran(transactionId, tran?.payment_method, tran?.location_id);

                    if (accountVault != null)
                    {
                        // The vault's own contact wins when it reports one.
                        tranProfile.CustomerProfileId = accountVault.contact_id ?? tranProfile.CustomerProfileId;
                        tranProfile.PaymentProfileId = accountVault.id;
                    }
                    else if (accountVault == null && !string.IsNullOrEmpty(tran?.account_vault_id))
                    {
                        // We got back a proper response. but no new objects. use the existing vault provided in record
                        tranProfile.PaymentProfileId = tran.account_vault_id;
                    }
                }
            }

            // If no vault was created and the transaction had none, PaymentProfileId is still null
            // here.
            return tranProfile;
        }

    }
}
