/*
 * Adds a stored flag to payment methods marking them as usable for card-present payments, plus a
 * key lookup by payment method ID, active only under the card-present license.
 */
using System;

using PX.Data;
using PX.Objects.CA;
using PX.Data.ReferentialIntegrity.Attributes;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPPaymentMethodCP : PXCacheExtension<PaymentMethod>
    {
        /// <summary>
        /// Same license check as the other card-present extensions; a throwing check disables the
        /// extension.
        /// </summary>
        public static bool IsActive()
        {
            try { return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoCP>(); }
            catch { return false; }
        }

        #region UsrIsAvailForCardPresent
        /// <summary>
        /// Stored in the database and hidden in the UI by default.
        /// </summary>
        [PXDBBool]
        [PXUIField(DisplayName = "Is Available For Card Present", Visible = false)]
        public Boolean? UsrIsAvailForCardPresent { get; set; }
        public abstract class usrIsAvailForCardPresent : PX.Data.BQL.BqlBool.Field<usrIsAvailForCardPresent> { }
        #endregion

        #region PK
        /// <summary>
        /// Finds a payment method by its ID alone.
        /// </summary>
        public class PK : PrimaryKeyOf<PaymentMethod>.By<PaymentMethod.paymentMethodID>
        {
            public static PaymentMethod Find(PXGraph graph, string paymentMethodID)
                => FindBy(graph, paymentMethodID);
        }
        #endregion
    }
}
