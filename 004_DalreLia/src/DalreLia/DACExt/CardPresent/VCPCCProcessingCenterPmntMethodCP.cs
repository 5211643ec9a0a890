/*
 * Adds a composite primary key lookup and a payment method foreign key to the processing center
 * payment method table, active only when the card-present feature is licensed.
 */
using PX.Data;
using PX.Objects.CA;
using PX.Data.ReferentialIntegrity.Attributes;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPCCProcessingCenterPmntMethodCP : PXCacheExtension<CCProcessingCenterPmntMethod>
    {
        /// <summary>
        /// Returns the license check for the card-present feature; any exception from that check
        /// yields false, which keeps the extension off.
        /// </summary>
        public static bool IsActive()
        {
            try { return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoCP>(); }
            catch { return false; }
        }

        #region PK

        /// <summary>
        /// Finds a record by both processing center ID and payment method ID.
        /// </summary>
        public class PK : PrimaryKeyOf<CCProcessingCenterPmntMethod>.By<CCProcessingCenterPmntMethod.processingCenterID, CCProcessingCenterPmntMethod.paymentMethodID>
        {
            public static CCProcessingCenterPmntMethod Find(PXGraph graph, string processingCenterID, string paymentMethodID)
                => FindBy(graph, processingCenterID, paymentMethodID);
        }

        #endregion

        #region PaymentMethodForeignKey

        /// <summary>
        /// Links each row's payment method ID to PaymentMethod.
        /// </summary>
        public class PaymentMethodFK : PrimaryKeyOf<PaymentMethod>.By<PaymentMethod.paymentMethodID>.ForeignKeyOf<CCProcessingCenterPmntMethod>.By<CCProcessingCenterPmntMethod.paymentMethodID> { }


        #endregion

    }
}
