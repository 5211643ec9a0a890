/*
 * Gives each warehouse an optional default processing center, active only under the IxdeVo
 * features license.
 */
using PX.Data;
using PX.Objects.CA;
using PX.Objects.IN;

namespace DalreLia.DACExt.IxdeVoFeatures
{
    public sealed class VCPINSiteExt : PXCacheExtension<INSite>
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

        #region UsrProcessingCenter
        /// <summary>
        /// The lookup lists only active processing centers; the field holds at most 10 characters
        /// and has no default, so it stays null until chosen.
        /// </summary>
        [PXDBString(10)]
        [PXSelector(typeof(Search<CCProcessingCenter.processingCenterID, Where<CCProcessingCenter.isActive, Equal<True>>>))]
        [PXUIField(DisplayName = "Deafult Processing Center")]
        public string UsrProcessingCenter { get; set; }
        public abstract class usrProcessingCenter : PX.Data.BQL.BqlString.Field<usrProcessingCenter> { }
        #endregion
    }
}
