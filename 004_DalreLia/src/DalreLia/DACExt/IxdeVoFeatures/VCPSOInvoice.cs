/*
 * Exposes the register's processing center ID on sales invoices, active under the IxdeVo features
 * license.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.SO;

namespace DalreLia.DACExt.IxdeVoFeatures
{
    public sealed class VCPSOInvoice : PXCacheExtension<SOInvoice>
    {
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            }
            catch
            {
                return false;
            }
        }

        #region UsrCCProcessingCenterID
        /// <summary>
        /// BqlField and BqlTable bind this to the ARRegister column of
        /// VCPARRegister.usrCCProcessingCenterID, so the sales and AR views of the invoice read one
        /// value. The lookup offers active centers linked to the invoice's current payment method,
        /// and ValidateValue false lets a value outside that list stay.
        /// </summary>
        [PXDBString(10, BqlField = typeof(VCPARRegister.usrCCProcessingCenterID), BqlTable = typeof(ARRegister))]
        [PXSelector(typeof(Search2<CCProcessingCenter.processingCenterID,
            InnerJoin<CCProcessingCenterPmntMethod, On<CCProcessingCenter.processingCenterID, Equal<CCProcessingCenterPmntMethod.processingCenterID>>>,
            Where<CCProcessingCenter.isActive, Equal<True>, And<CCProcessingCenterPmntMethod.paymentMethodID, Equal<Current<SOInvoice.paymentMethodID>>>>>), ValidateValue = false)]
        [PXUIField(DisplayName = "Proc. Center ID")]
        public string UsrCCProcessingCenterID { get; set; }
        public abstract class usrCCProcessingCenterID : PX.Data.BQL.BqlString.Field<usrCCProcessingCenterID> { }
        #endregion
    }
}
