/*
 * Changes how the card/account field on cash sales is looked up and stored. It is active only when
 * the usrIxdeVoFeatures license check passes and the usrIxdeVoDoNotStoreCard check does not. Two
 * cache-attached handlers each append attributes to ARCashSale.pMInstanceID: one narrows its
 * lookup, and the other maps it to the ARPayment column and labels it.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.AR.Standalone;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Payment.ChargeCard;
using DalreLia.OtherClasses;
using PX.Objects.CA.BankStatementImport;
using static PX.Objects.AR.ARCashSaleEntry;
using PX.Objects.AR.GraphExtensions;
using PX.Objects.AR.CCPaymentProcessing;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using ARCashSale = PX.Objects.AR.Standalone.ARCashSale;

namespace DalreLia.GraphExt.VelocITFeatures
{
    public class VCPARCashSaleEntryExt_PMInstanceID : PXGraphExtension<ARCashSaleEntry>
    {
        #region License
        public static bool IsActive()
        {
            try
            {
                // An exception from either check is caught below and leaves the extension
                // inactive.
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>() && !Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
            }
            catch
            {
                return false;
            }
        }
        #endregion
        #region CacheAttached
        /// <summary>
        /// Lists the saved methods of the sale's customer that match its payment method and
        /// processing center and are active. The currently chosen method is also listed even when
        /// inactive, so an existing sale still shows it. ValidateValue = false lets a value outside
        /// the list be kept.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Append)]
        [PXSelector(typeof(
            Search<CustomerPaymentMethod.pMInstanceID,
                Where<CustomerPaymentMethod.bAccountID, Equal<Current<ARCashSale.customerID>>,
                    And<CustomerPaymentMethod.paymentMethodID, Equal<Current<ARCashSale.paymentMethodID>>,
                        And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current<ARCashSale.processingCenterID>>,
                            And<Where<CustomerPaymentMethod.isActive, Equal<True>,
                                Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<ARCashSale.pMInstanceID>>>>>>>>>),
            DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false)]
        protected void _(Events.CacheAttached<ARCashSale.pMInstanceID> e)
        {
        }
        #endregion

        #region CacheAttached
        [PXMergeAttributes(Method = MergeMethod.Append)]
        [PXDBInt(BqlField = typeof(ARPayment.pMInstanceID))]
        [PXUIField(DisplayName = "Card/Account No")]
        protected virtual void ARCashSale_PMInstanceID_CacheAttached(PXCache cache)
        {
        }
        #endregion
    }
}
