/*
 * Shows the business-account do-not-store-card and cash-customer flags on customers, under the
 * same license feature.
 */
using PX.Data;
using PX.Objects.AR;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.DACExt.IxdeVoDoNotStoreCard
{
    public sealed class VCPCustomerDNSCExt : PXCacheExtension<Customer>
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
        /// BqlField maps this to the same column as VCPBAccountDNSCExt.usrDoNotStoreCreditCard, so
        /// a change made through either the customer or the business account is one stored value.
        /// </summary>
        [PXDBBool(BqlField = typeof(VCPBAccountDNSCExt.usrDoNotStoreCreditCard))]
        [PXDefault(typeof(VCPARSetupExt.usrDoNotSaveCard),
                    PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Do Not Store Credit Card")]
        public bool? UsrDoNotStoreCreditCard { get; set; }
        public abstract class usrDoNotStoreCreditCard : PX.Data.BQL.BqlBool.Field<usrDoNotStoreCreditCard> { }
        #endregion

        #region UsrCashCustomer
        /// <summary>
        /// This also shares its column with the business-account extension; both declare the same
        /// false default, so a new record starts unchecked whichever cache creates it.
        /// </summary>
        [PXDBBool(BqlField = typeof(VCPBAccountDNSCExt.usrCashCustomer))]
        [PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Cash Customer")]
        public bool? UsrCashCustomer { get; set; }
        public abstract class usrCashCustomer : PX.Data.BQL.BqlBool.Field<usrCashCustomer> { }
        #endregion
    }
}
