/*
 * Puts a custom card selector on the PMInstanceID field of both the quick-payment record and the
 * invoice in sales invoice entry, active only under the same licensed feature. For flagged
 * customers, the quick payment's card defaults to empty instead of a stored card.
 */
using PX.BarcodeProcessing;
using PX.Data;
using PX.Data.BQL.Fluent;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Objects.Extensions.PaymentTransaction;
using PX.Objects.SO;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.GraphExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoDoNotStoreCard
{
    public class VCPSOInvoiceEntryDNSCExt : PXGraphExtension<SOInvoiceEntry>
    {
        /// <summary>
        /// A failing license check counts as inactive.
        /// </summary>
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Without a merge attribute, these declarations replace every attribute on the field, so
        /// the type and display name are declared again alongside the selector.
        /// </summary>
        [PXDBInt()]
        [PXUIField(DisplayName = "Card/Account No")]
        [PMInstanceIdSelectorSOInvoice(DescriptionField = typeof(CustomerPaymentMethod.descr))]
        protected virtual void SOQuickPayment_PMInstanceID_CacheAttached(PXCache cache)
        {
        }

		[PXDBInt()]
		[PXUIField(DisplayName = "Card/Account No")]
		[PMInstanceIdSelectorSOInvoice(DescriptionField = typeof(CustomerPaymentMethod.descr))]
		protected virtual void SOInvoice_PMInstanceID_CacheAttached(PXCache cache)
		{
		}

		/// <summary>
		/// The customer comes from the invoice's current document, and the flag is read from the
		/// BAccount extension. Here a flagged customer gets null rather than the 0 used on
		/// payments, and the base handler is skipped by returning early. When there is no
		/// quick-payment row or no current invoice, the base defaulting runs.
		/// </summary>
		protected void SOQuickPayment_PMInstanceID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e, PXFieldDefaulting BaseObject)
        {
			SOQuickPayment row = e.Row as SOQuickPayment;
			ARInvoice currentInvoice = Base.Document.Current;
            if (row != null && currentInvoice != null)
			{	
                BAccount customer = BAccount.PK.Find(Base, currentInvoice.CustomerID);
                VCPBAccountDNSCExt customerExt = customer?.GetExtension<VCPBAccountDNSCExt>();
				if (customerExt?.UsrDoNotStoreCreditCard ?? false) 
                {
                    e.NewValue = null;
					return;
				}
			}

			BaseObject?.Invoke(sender, e);
		}
	}
}
