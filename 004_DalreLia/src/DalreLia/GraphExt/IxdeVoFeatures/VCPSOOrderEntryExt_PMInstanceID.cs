/*
 * Narrows the saved-card lookups on the sales order screen, both on the order and in its
 * quick-payment dialog, to the order customer's cards that match the chosen payment method and
 * processing center and have an expiration date.
 */
using PX.CCProcessingBase;
using PX.Data;
using PX.Data.BQL;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CS;
using PX.Objects.SO;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPSOOrderEntryExt_PMInstanceID : PXGraphExtension<SOOrderEntry>
    {
        /// <summary>
        /// Active only when the first feature is licensed and the do-not-store-card feature is not;
        /// a failed license check leaves it off.
        /// </summary>
        public static bool IsActive() 
        { try { return Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>() && !Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>(); } catch { return false; } }
        #region Event Handlers
        #region SOOrderEntryExt_PMInstanceID       

        /// <summary>
        /// Quick-payment card lookup filtered by the dialog's payment method and center; inactive
        /// cards are hidden unless already selected, and ValidateValue false lets such a stored
        /// value stand.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID,
                Where<CustomerPaymentMethod.bAccountID, Equal<Current2<SOOrder.customerID>>,
                  And<CustomerPaymentMethod.paymentMethodID, Equal<Current2<SOQuickPayment.paymentMethodID>>,
                  And2<Where<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current2<SOQuickPayment.processingCenterID>>>,
                  And2<Where<CustomerPaymentMethod.expirationDate, IsNotNull>,
                     And<Where<CustomerPaymentMethod.isActive, Equal<boolTrue>, Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<SOQuickPayment.pMInstanceID>>>>>>>>>>), DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false, BqlTable = typeof(CustomerPaymentMethod))]
        protected void _(Events.CacheAttached<SOQuickPayment.pMInstanceID> e) { }

        /// <summary>
        /// Same filter for the order's own card field, using the order's payment method and the
        /// center from the VCPSOOrder extension.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID, 
                Where<CustomerPaymentMethod.bAccountID, Equal<Current2<SOOrder.customerID>>, 
                  And<CustomerPaymentMethod.paymentMethodID, Equal<Current2<SOOrder.paymentMethodID>>, 
                  And2<Where<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current2<VCPSOOrder.usrCCProcessingCenterID>>>, 
                  And2<Where<CustomerPaymentMethod.expirationDate, IsNotNull>, 
                     And<Where<CustomerPaymentMethod.isActive, Equal<boolTrue>, Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<SOOrder.pMInstanceID>>>>>>>>>>), DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false)]
        protected void _(Events.CacheAttached<SOOrder.pMInstanceID> e) { }
        #endregion

        #endregion
    }
}
