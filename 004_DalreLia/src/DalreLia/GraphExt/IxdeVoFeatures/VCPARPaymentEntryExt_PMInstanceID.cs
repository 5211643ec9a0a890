/*
 * Limits the card choices on a payment to the customer's cards for the current payment method and
 * processing center that have an expiration date and are active. The card already on the payment
 * is still accepted even if it is inactive, and ValidateValue = false keeps a stored value that is
 * outside that list. The extension runs only with the feature licensed and the do-not-store-card
 * option off.
 */
using PX.Data;
using PX.Data.BQL;
using PX.Data.BQL.Fluent;
using PX.Objects.CA;
using PX.Objects.AR;
using PX.Objects.CR;
using DalreLia.DAC;
using DalreLia.DACExt;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.GraphExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
	public class VCPARPaymentEntryExt_PMInstanceID : PXGraphExtension<ARPaymentEntry>
	{
		public static bool IsActive() {
			try {
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>() && !Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
			} catch {
				return false;
			}
		}

		[PXMergeAttributes(Method = MergeMethod.Merge)]
		[PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID,
			Where<CustomerPaymentMethod.bAccountID, Equal<Current<ARPayment.customerID>>,
				And<CustomerPaymentMethod.paymentMethodID, Equal<Current<ARPayment.paymentMethodID>>,
				And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current<ARPayment.processingCenterID>>,
				And<CustomerPaymentMethod.expirationDate,IsNotNull, And<Where<CustomerPaymentMethod.isActive, Equal<True>,
				Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<ARPayment.pMInstanceID>>>>>>>>>>),
			DescriptionField = typeof(CustomerPaymentMethod.descr),
			ValidateValue = false)]
		protected virtual void ARPayment_PMInstanceID_CacheAttached(PXCache cache)
		{
		}
	}
}
