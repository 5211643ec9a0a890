/*
 * Restricts a company's credit-card cash account to cash accounts linked, through a payment
 * method, to the company's chosen processing center. It also resets that account whenever the
 * processing center changes, and the extension only loads when the feature license check succeeds.
 */
using PX.Data;
using PX.Objects.CA;
using PX.Objects.GL;
using PX.Objects.CR;
using PX.Objects.CS;
using PX.Objects.CS.DAC;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPOrganizationMaintExt : PXGraphExtension<PX.Objects.CS.OrganizationMaint>
    {

        public static bool IsActive()
        {
            // An exception thrown by the license check is treated as inactive, so the extension is
            // simply not loaded.
            try {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Merged into the existing field attributes. GroupBy keeps one row per cash account even
        /// when several payment methods link it to the center, and ValidateValue checks values
        /// against this list.
        /// </summary>
        [CashAccount(
            typeof(Search5<CashAccount.cashAccountID,
                InnerJoin<PaymentMethodAccount,
                    On<PaymentMethodAccount.cashAccountID, Equal<CashAccount.cashAccountID>>,
                InnerJoin<CCProcessingCenterPmntMethod,
                    On<CCProcessingCenterPmntMethod.paymentMethodID, Equal<PaymentMethodAccount.paymentMethodID>>>>,
                Where<CCProcessingCenterPmntMethod.processingCenterID, Equal<Current<VCPBAccountExt.usrProcessingCenter>>,
                    And<Match<Current<AccessInfo.userName>>>>,
                Aggregate<GroupBy<CashAccount.cashAccountID>>>),
            BqlTable = typeof(BAccount),
            BqlField = typeof(VCPBAccountExt.usrCCCashAccountID),
            Visibility = PXUIVisibility.Visible,
            ValidateValue = true
            ),
            PXMergeAttributes(Method = MergeMethod.Merge)
            ]
        protected void _(PX.Data.Events.CacheAttached<VCPBAccountExt.usrCCCashAccountID> e)
        {
        }

        protected void _(PX.Data.Events.FieldUpdated<VCPBAccountExt.usrProcessingCenter> e)
        {
            if (e.Row != null)
            {
                OrganizationBAccount organization = Base.BAccount.Current;
                VCPBAccountExt organizationExt = PXCache<OrganizationBAccount>.GetExtension<DACExt.IxdeVoFeatures.VCPBAccountExt>(organization);
                // Acts on the current organization record rather than e.Row. The field is cleared
                // directly on the extension and again through SetValueExt so its field events
                // fire.
                organizationExt.UsrCCCashAccountID = null;
                e.Cache.SetValueExt<VCPBAccountExt.usrCCCashAccountID>(organization, null);
            }
        }

}
}
