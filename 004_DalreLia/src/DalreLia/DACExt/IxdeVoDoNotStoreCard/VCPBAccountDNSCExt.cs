/*
 * Adds two stored flags to business accounts, one for not storing cards and one for cash
 * customers, active only while the do-not-store-card license feature is on.
 */
using PX.Data;
using PX.Objects.CR;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.DACExt.IxdeVoDoNotStoreCard
{
    public sealed class VCPBAccountDNSCExt : PXCacheExtension<BAccount>
    {
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
            }
            catch
            {
                return false;
            }
        }

        #region UsrDoNotStoreCreditCard
        /// <summary>
        /// New accounts take their default from the usrDoNotSaveCard field of VCPARSetupExt; the
        /// field itself may still be saved as null because the persisting check is off.
        /// </summary>
        [PXDBBool()]
        [PXDefault(typeof(VCPARSetupExt.usrDoNotSaveCard),
                    PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Do Not Store Credit Card")]
        public bool? UsrDoNotStoreCreditCard { get; set; }
        public abstract class usrDoNotStoreCreditCard : PX.Data.BQL.BqlBool.Field<usrDoNotStoreCreditCard> { }
        #endregion

        #region UsrCashCustomer
        [PXDBBool]
        [PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Cash Customer")]
        public bool? UsrCashCustomer { get; set; }
        public abstract class usrCashCustomer : PX.Data.BQL.BqlBool.Field<usrCashCustomer> { }
        #endregion
    }
}
