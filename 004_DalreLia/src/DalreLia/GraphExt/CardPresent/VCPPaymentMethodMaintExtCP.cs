/*
 * While the card-present license feature is on, the payment method screen runs its usual
 * row-selected logic first and then always shows the card-present availability field for each
 * selected payment method.
 */
using DalreLia;
using DalreLia.DACExt;
using PX.Data;
using PX.Objects.CA;
using DalreLia.GraphExt.CardPresent;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt.CardPresent;

namespace DalreLia.GraphExt.CardPresent
{
	public class VCPPaymentMethodMaintExtCP : PXGraphExtension<PaymentMethodMaint>
	{
		#region Feature Enabled

		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoCP>();

			}
			catch
			{
				return false;
			}
		}

		#endregion

		#region Event Handlers

		protected void PaymentMethod_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseMethod)
		{
			
			// The base handler runs first, so the visibility set next takes precedence over it.
			if (BaseMethod != null) BaseMethod(sender, e);
			var row = e.Row;
			if (row != null) PXUIFieldAttribute.SetVisible<VCPPaymentMethodCP.usrIsAvailForCardPresent>(sender, e.Row, true);
		}
		#endregion

	}
}
