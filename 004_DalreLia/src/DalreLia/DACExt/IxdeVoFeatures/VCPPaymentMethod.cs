/*
 * Adds an ACH flag to payment methods and two ways to load a payment method: by its ID, or by a
 * saved profile ID found among customer payment method details.
 */
using PX.Data;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR;
using PX.Objects.CA;
using System;
using System.Linq;
using System.Text;

namespace DalreLia.DACExt.IxdeVoFeatures
{
    public sealed class VCPPaymentMethod : PXCacheExtension<PaymentMethod>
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

        #region UsrVCPIsACH
        /// <summary>
        /// Defaults to false, and a null may still be saved because the persisting check is off.
        /// </summary>
        [PXDBBool()]
        [PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "ACH (eCheck)")]
        public bool? UsrVCPIsACH { get; set; }
        public abstract class usrVCPIsACH : PX.Data.BQL.BqlBool.Field<usrVCPIsACH> { }
        #endregion

        #region Keys
        new public class PK : PrimaryKeyOf<PaymentMethod>.By<PaymentMethod.paymentMethodID>
        {
            public new static PaymentMethod Find(PXGraph graph, string paymentMethodID) => FindBy(graph, paymentMethodID);
        }
        new public class UK : PrimaryKeyOf<PaymentMethod>.By<CustomerPaymentMethodDetail.value>
        {
            public new static PaymentMethod Find(PXGraph graph, string ProfileID)
            {
                // Matches a detail row whose detail ID is CCPID and whose value is the Base64 of
                // the profile ID's UTF-16 bytes; the query has no ordering, so when several rows
                // match, the first one returned is used.
                CustomerPaymentMethodDetail pmCPMDetail = PXSelect<CustomerPaymentMethodDetail,
                    Where<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>, And<CustomerPaymentMethodDetail.value, Equal<Required<CustomerPaymentMethodDetail.value>>>>>.Select
                    (graph, "CCPID", Convert.ToBase64String(Encoding.Unicode.GetBytes(ProfileID)));
                // A missing detail passes a null payment method ID to PK.Find.
                return PK.Find(graph, pmCPMDetail?.PaymentMethodID);
            }
        }
        #endregion
    }

}
