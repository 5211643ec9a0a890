/*
 * Narrows the stored-card selectors on the sales invoice, AR invoice and quick payment to the
 * customer's payment methods that match the current payment method and processing center. Inactive
 * cards are listed only when already selected, and ValidateValue = false lets a value outside the
 * list stand. The extension loads only when the feature is licensed and the do-not-store-card
 * option is not.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.SO;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPSOInvoiceEntryExt_PMInstanceID : PXGraphExtension<SOInvoiceEntry>
    {
        public static bool IsActive()
        {
            // Both license checks must pass; an exception from either disables the extension.
            try {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>() &&
                !Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Customer, payment method and processing center all come from the current sales invoice,
        /// with the center read from its extension field.
        /// </summary>
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID, Where<
            CustomerPaymentMethod.bAccountID, Equal<Current2<SOInvoice.customerID>>,
                And<CustomerPaymentMethod.paymentMethodID, Equal<Current2<SOInvoice.paymentMethodID>>,
                    And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current2<VCPSOInvoice.usrCCProcessingCenterID>>,
                    And<Where<CustomerPaymentMethod.isActive, Equal<True>, Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<SOInvoice.pMInstanceID>>>>>>>>>),
                    DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false)]
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        protected virtual void SOInvoice_PMInstanceID_CacheAttached(PXCache cache)
        {

        }

        /// <summary>
        /// The same filter is applied to the AR invoice record, while the processing center is
        /// still read from the sales invoice extension field.
        /// </summary>
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID, Where<
            CustomerPaymentMethod.bAccountID, Equal<Current2<ARInvoice.customerID>>,
                And<CustomerPaymentMethod.paymentMethodID, Equal<Current2<ARInvoice.paymentMethodID>>,
                    And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current2<VCPSOInvoice.usrCCProcessingCenterID>>,
                    And<Where<CustomerPaymentMethod.isActive, Equal<True>, Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<ARInvoice.pMInstanceID>>>>>>>>>),
                    DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false)]
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        protected virtual void ARInvoice_PMInstanceID_CacheAttached(PXCache cache)
        {

        }

        /// <summary>
        /// For the quick payment, the payment method and processing center come from the quick
        /// payment itself while the customer comes from the invoice, so the list follows what is
        /// picked there.
        /// </summary>
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID, Where<
            CustomerPaymentMethod.bAccountID, Equal<Current2<SOInvoice.customerID>>,
                And<CustomerPaymentMethod.paymentMethodID, Equal<Current2<SOQuickPayment.paymentMethodID>>,
                    And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current2<SOQuickPayment.processingCenterID>>,
                    And<Where<CustomerPaymentMethod.isActive, Equal<True>, Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<SOQuickPayment.pMInstanceID>>>>>>>>>),
                    DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false)]
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        protected virtual void SOQuickPayment_PMInstanceID_CacheAttached(PXCache cache)
        {

        }
    }

}
