/*
 * Adds document-origin fields to customer payment methods and supplies key classes and a count
 * helper for looking up saved payment profiles. Default finds a customer's default payment method
 * and returns it only when its payment method matches the one asked for. TK finds the newest
 * active profile that has an expiration date and whose Token detail matches a Base64-encoded
 * token. All of it is active only under the IxdeVo features license.
 */
using PX.Objects.AR;
using System;
using System.Text;
using PX.Data;
using PX.Objects.CA;
using System.Linq;
using PX.Data.ReferentialIntegrity.Attributes;

namespace DalreLia.DACExt.IxdeVoFeatures
{
    public sealed class VCPCustomerPaymentMethodExt : PXCacheExtension<CustomerPaymentMethod>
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

        #region UsrCreatedOnDocType
        [PXDBString(10)]
        [PXUIField(DisplayName = "Created On Doc Type")]
        public string UsrCreatedOnDocType { get; set; }
        public abstract class usrCreatedOnDocType : PX.Data.BQL.BqlString.Field<usrCreatedOnDocType> { }
        #endregion

        #region UsrCreatedOnDocNumber
        [PXDBString(30)]
        [PXUIField(DisplayName = "Created On Doc Number")]
        public string UsrCreatedOnDocNumber { get; set; }
        public abstract class usrCreatedOnDocNumber : PX.Data.BQL.BqlString.Field<usrCreatedOnDocNumber> { }
        #endregion

        #region ProfileCount
        /// <summary>
        /// Runs a fresh query on each call and returns the number of CustomerProcessingCenterID
        /// rows for the account and processing center, or 0 when none match; the int count is
        /// widened to int?.
        /// </summary>
        public static int? ProfileCount(PXGraph graph, int? baccountID, string processingCenterID)
        {
            return PXSelect<CustomerProcessingCenterID, Where<CustomerProcessingCenterID.bAccountID, Equal<Required<CustomerProcessingCenterID.bAccountID>>,
                And<CustomerProcessingCenterID.cCProcessingCenterID, Equal<Required<CustomerProcessingCenterID.cCProcessingCenterID>>>>>.Select(graph, baccountID, processingCenterID).Count;
        }
        #endregion


        #region Keys
        public new class PK : PrimaryKeyOf<CustomerPaymentMethod>.By<CustomerPaymentMethod.pMInstanceID>
        {
            public new static CustomerPaymentMethod Find(PXGraph graph, int? PMInstanceID) => FindBy(graph, PMInstanceID);
        }
        public new class UK : PrimaryKeyOf<CustomerPaymentMethod>.By<CustomerPaymentMethod.cCProcessingCenterID, CustomerPaymentMethod.paymentMethodID, CustomerPaymentMethod.bAccountID>
        {
            public new static CustomerPaymentMethod Find(PXGraph graph, string ProcessingCenterID, string PaymentMethodID, int? BAccountID) => FindBy(graph, ProcessingCenterID, PaymentMethodID, BAccountID);
        }
        public new class Default : PrimaryKeyOf<CustomerPaymentMethod>.By<CustomerPaymentMethod.bAccountID>
        {
            public new static CustomerPaymentMethod Find(PXGraph graph, int? BAccountID, string PaymentMethodID)
            {
                // A missing customer gives a null DefPMInstanceID, which is passed on to PK.Find.
                Customer customer = Customer.PK.Find(graph, BAccountID);
                CustomerPaymentMethod defaultPM = CustomerPaymentMethod.PK.Find(graph, customer?.DefPMInstanceID);
                // Uses ordinal string comparison: with a default method of VISA, asking for VISA
                // returns it and asking for MC returns null; a missing default always yields null.
                if (defaultPM?.PaymentMethodID == PaymentMethodID) return defaultPM; else return null;
            }
        }
        public new class TK : PrimaryKeyOf<CustomerPaymentMethod>.By<CustomerPaymentMethod.cCProcessingCenterID, CustomerPaymentMethod.paymentMethodID, CustomerPaymentMethod.bAccountID, CustomerPaymentMethodDetail.value>
        {
            public new static CustomerPaymentMethod Find(PXGraph graph, string ProcessingCenterID, string PaymentMethodID, int? BAccountID, string Token)
            {
                // Arguments must follow the Required order: detail ID Token, payment method,
                // processing center, account, value. The token is compared in encoded form, so AB
                // becomes the UTF-16 bytes 41 00 42 00 and then QQBCAA==; a null token makes
                // GetBytes throw.
                CustomerPaymentMethodDetail pmCPMDetails = PXSelectJoin<CustomerPaymentMethodDetail,
                    InnerJoin<CustomerPaymentMethod, On<CustomerPaymentMethod.pMInstanceID, Equal<CustomerPaymentMethodDetail.pMInstanceID>>>,
                    Where<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>,
                    And<CustomerPaymentMethod.isActive, Equal<True>,
                    And<CustomerPaymentMethodDetail.paymentMethodID, Equal<Required<CustomerPaymentMethodDetail.paymentMethodID>>,
                    And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                    And<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
                    And<CustomerPaymentMethod.expirationDate, IsNotNull,
                    And<CustomerPaymentMethodDetail.value, Equal<Required<CustomerPaymentMethodDetail.value>>>>>>>>>,
                    OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>.Select(graph, "Token", PaymentMethodID, ProcessingCenterID, BAccountID, Convert.ToBase64String(Encoding.Unicode.GetBytes(Token)));
                // The result set converts to its first row, which is the most recently created
                // match because of the descending CreatedDateTime order; with no match the
                // PMInstanceID passed here is null.
                return PK.Find(graph, pmCPMDetails?.PMInstanceID);
            }
        }
        #endregion
    }
}
