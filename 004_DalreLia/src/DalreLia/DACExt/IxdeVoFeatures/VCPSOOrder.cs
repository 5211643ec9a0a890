/*
 * Adds a processing center choice to sales orders, stored in the order's own table and active
 * under the IxdeVo features license.
 */
using PX.Data;
using PX.Objects.CA;
using PX.Objects.SO;

namespace DalreLia.DACExt.IxdeVoFeatures
{
    public sealed class VCPSOOrder : PXCacheExtension<SOOrder>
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
        /// Unlike the invoice field there is no BqlTable, so the value lives on SOOrder. The lookup
        /// is filtered by the order's current payment method, and ValidateValue false keeps values
        /// that are not in that list.
        /// </summary>
        [PXDBString(10)]
        [PXSelector(typeof(Search2<CCProcessingCenter.processingCenterID,
            InnerJoin<CCProcessingCenterPmntMethod, On<CCProcessingCenter.processingCenterID, Equal<CCProcessingCenterPmntMethod.processingCenterID>>>,
            Where<CCProcessingCenter.isActive, Equal<True>, And<CCProcessingCenterPmntMethod.paymentMethodID, Equal<Current<SOOrder.paymentMethodID>>>>>), ValidateValue = false)]
        [PXUIField(DisplayName = "Proc. Center ID")]
        public string UsrCCProcessingCenterID { get; set; }
        public abstract class usrCCProcessingCenterID : PX.Data.BQL.BqlString.Field<usrCCProcessingCenterID> { }
        #endregion
    }
}
