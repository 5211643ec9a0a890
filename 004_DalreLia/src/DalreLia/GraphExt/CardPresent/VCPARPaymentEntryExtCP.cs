/*
 * Links a card-present terminal field to refund documents (DocType "REF") in the AR payment
 * screen. Changing the processing center clears the terminal and re-defaults PMInstanceID. Reading
 * the terminal field fills it once from the user's default terminal, or with "xxx" when none
 * applies, and updating it sets IsCCPayment and PMInstanceID. The code treats "xxx" like an empty
 * terminal and uses PMInstanceID 0 while a terminal is chosen. Before saving, PMInstanceID is
 * adjusted to the terminal and the document status, and RowSelected shows or hides the terminal
 * and payment-profile fields to match.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CS;
using System.Linq;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt.IxdeVoFeatures;
using static PX.Data.BQL.BqlPlaceholder;

namespace DalreLia.GraphExt.CardPresent
{
	public class VCPARPaymentEntryExtCP : PXGraphExtension<ARPaymentEntry>

		{
			/// <summary>
			/// The extension is active only when the card-present feature is licensed; any
			/// exception from the license check turns it off instead of being raised.
			/// </summary>
			public static bool IsActive()
			{
				try
				{
					return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoCP>();
				}
				catch
				{
					return false;
				}
			}
		protected void _(Events.FieldUpdated<ARPayment.processingCenterID> e)
		{
			var row = (ARPayment)e.Row;
			if (row != null)
			{
				VCPARPaymentCP row_cp = row.GetExtension<VCPARPaymentCP>();

				// The terminal is cleared through SetValueExt so its FieldUpdated handler runs;
				// PMInstanceID is nulled first so the FieldDefaulting raised below yields a fresh
				// default, which is then set with events.
				row_cp.UsrSelectedTerminal = null;
				row.PMInstanceID = null; // Used for credit card
				e.Cache.SetValueExt<VCPARPaymentCP.usrSelectedTerminal>(row, null);
				e.Cache.RaiseFieldDefaulting<ARPayment.pMInstanceID>(row, out object newValue);
				e.Cache.SetValueExt<ARPayment.pMInstanceID>(row, newValue);
			}
		}
		protected void ARPayment_UsrSelectedTerminal_FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e)
		{
			var row = (ARPayment)e.Row;
			if (row != null)
			{
				var row_cp = row.GetExtension<VCPARPaymentCP>();

				// The lookup runs only while the terminal is empty; because both branches write a
				// non-empty value, later reads skip it.
				if (row.DocType == "REF" && !string.IsNullOrWhiteSpace(row.ProcessingCenterID) && string.IsNullOrWhiteSpace(row_cp.UsrSelectedTerminal))
				{
					// Finds the default terminal stored for the current user and this processing
					// center.
					DAC.CardPresent.VCPDefaultBoltTerminal boltTerminal = PXSelect<VCPDefaultBoltTerminal,
									Where<VCPDefaultBoltTerminal.userID, Equal<Required<VCPDefaultBoltTerminal.userID>>,
										And<VCPDefaultBoltTerminal.cCProcessingCenter, Equal<Required<VCPDefaultBoltTerminal.cCProcessingCenter>>>>>.
												Select(Base, Base.Accessinfo.UserID, row.ProcessingCenterID);
					VCPPaymentMethodCP paymentMethodCP = PaymentMethod.PK.Find(Base, row.PaymentMethodID)?.GetExtension<VCPPaymentMethodCP>();
					// A terminal is filled only for a card-present payment method and when
					// PMInstanceID is null or 0, so an existing payment profile is kept.
					if (boltTerminal != null && paymentMethodCP?.UsrIsAvailForCardPresent == true && (row.PMInstanceID ?? 0) == 0)
					{
						if (e.ReturnValue != boltTerminal.Hsn)
						{
							e.ReturnValue = boltTerminal.Hsn;
							// SetValueExt raises FieldUpdated, which marks the payment as a card
							// payment.
							sender.SetValueExt<VCPARPaymentCP.usrSelectedTerminal>(row, boltTerminal.Hsn);
							row.PMInstanceID = 0;
							sender.SetValueExt<ARPayment.pMInstanceID>(row, row.PMInstanceID);
						}
					}
					else
					{
						if (e.ReturnValue != "xxx")
						{
							e.ReturnValue = "xxx";
							// SetValue raises no events, so "xxx" changes nothing else.
							sender.SetValue<VCPARPaymentCP.usrSelectedTerminal>(row, "xxx");
						}
					}
				}
			}
		}
			protected void ARPayment_UsrSelectedTerminal_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseObject)
			{
				if (baseObject != null)
				{
					// The base handler runs first, so the values set below override whatever it
					// set.
					baseObject(sender, e);
				}
				var row = e.Row;
				if (row != null)
				{
					ARPayment payment = (ARPayment)row;
					var row_cp = payment.GetExtension<VCPARPaymentCP>();

					if (payment.DocType == "REF" && !string.IsNullOrWhiteSpace(payment.ProcessingCenterID))
					{
						// With a real terminal, PMInstanceID becomes 0 and CCTransactionRefund is
						// cleared; otherwise PMInstanceID is re-defaulted without raising events.
						// Both branches set IsCCPayment to true.
						if (!string.IsNullOrWhiteSpace(row_cp.UsrSelectedTerminal) && row_cp.UsrSelectedTerminal != "xxx")
						{
							payment.IsCCPayment = true;
							sender.SetValueExt<ARPayment.isCCPayment>(payment, payment.IsCCPayment);
							payment.PMInstanceID = 0; // Used for credit card
							sender.SetValueExt<ARPayment.pMInstanceID>(payment, payment.PMInstanceID);
							sender.SetValue<ARPayment.cCTransactionRefund>(payment, false);
						}
						else
						{
							payment.IsCCPayment = true;
							sender.SetValueExt<ARPayment.isCCPayment>(payment, payment.IsCCPayment);
							payment.PMInstanceID = null; // Used for credit card
							if (payment.PMInstanceID == null)
							{
								sender.RaiseFieldDefaulting<ARPayment.pMInstanceID>(payment, out object pMInstanceID);
								sender.SetValue<ARPayment.pMInstanceID>(payment, pMInstanceID);
							}
						}
					}
				}
			}
			protected void ARPayment_RowPersisting(PXCache sender, PXRowPersistingEventArgs e, PXRowPersisting baseMethod)
			{
				var row = (ARPayment)e.Row;
				if (row != null)
				{
					var row_cp = row.GetExtension<VCPARPaymentCP>();

					// Applies only to refunds whose payment method requires AR processing and has
					// type "CCD".
					if (row.DocType == "REF")
					{
						PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
						if (paymentMethod?.ARIsProcessingRequired == true && paymentMethod.PaymentType == "CCD")
						{
							var activeTransactionState = PX.Objects.AR.CCPaymentProcessing.Helpers.ExternalTranHelper.GetActiveTransactionState(Base, Base.ExternalTran);

							if (!string.IsNullOrWhiteSpace(row_cp?.UsrSelectedTerminal) && row_cp?.UsrSelectedTerminal != "xxx")
							{
								// With a terminal, status "W" keeps PMInstanceID at 0; any other
								// status clears it.
								if (row.Status == "W")
									row.PMInstanceID = 0; // Used for credit card
								else
									row.PMInstanceID = null; // Used for credit card
							}
							else if (row.PMInstanceID == 0 && !activeTransactionState.IsRefunded)
							{ // if there's no payment profile then we set Instance to null
								row.PMInstanceID = null; // Used for credit card
							}
						}
					}
				}

				// The base handler runs last, so it sees the adjusted PMInstanceID.
				baseMethod?.Invoke(sender, e);
			}
		protected void ARPayment_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
		{	
			// The base handler runs first, so the UI settings below take effect over it.
			if(BaseObject!=null)	BaseObject(sender, e);
			var row = (ARPayment)e.Row;
			if (row != null)
			{
				var row_cp = row.GetExtension<VCPARPaymentCP>();
				PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
				// An empty key is passed when no processing center is set, so Find still gets a
				// non-null value.
				CCProcessingCenter processingCenter = VCPCCProcessingCenter.PK.Find(Base, row.ProcessingCenterID ?? "");

				if (paymentMethod?.PaymentType == "CCD")
				{
					if (row.DocType == "REF")
					{
						sender.AdjustUI(row).For<VCPARPaymentCP.usrSelectedTerminal>(ui =>
						{
							// The terminal field is shown only for processing centers whose type
							// name contains "IxdeVo".
							ui.Visible = processingCenter?.ProcessingTypeName?.Contains("IxdeVo") ?? false;
						});
						if (!string.IsNullOrWhiteSpace(row_cp.UsrSelectedTerminal) && row_cp.UsrSelectedTerminal != "xxx")
						{
							// While a terminal is chosen, PMInstanceID is hidden and not required,
							// so saving with the value 0 passes the default check.
							PXUIFieldAttribute.SetVisible<ARPayment.pMInstanceID>(sender, row, false);
							PXUIFieldAttribute.SetRequired<ARPayment.pMInstanceID>(sender, false);
							PXDefaultAttribute.SetPersistingCheck<ARPayment.pMInstanceID>(sender, row, PXPersistingCheck.Nothing);
						}
						else
						{
							PXUIFieldAttribute.SetVisible<ARPayment.pMInstanceID>(sender, row, true);
						}

						var activeTransactionState = PX.Objects.AR.CCPaymentProcessing.Helpers.ExternalTranHelper.GetActiveTransactionState(Base, Base.ExternalTran);

						// Evaluates to true when integrated card processing is installed;
						// otherwise it is true only while the active transaction is active. The
						// result controls whether the processing-transaction view can be selected.
						bool isRefundsEnabled = PXAccess.FeatureInstalled<FeaturesSet.integratedCardProcessing>() ||
							(!PXAccess.FeatureInstalled<FeaturesSet.integratedCardProcessing>() && activeTransactionState.IsActive);

						Base.ccProcTran.Cache.AllowSelect = isRefundsEnabled;
						if (activeTransactionState.IsRefunded)
						{
							// A refunded transaction also makes PMInstanceID optional when saving.
							PXUIFieldAttribute.SetRequired<ARPayment.pMInstanceID>(sender, false);
							PXDefaultAttribute.SetPersistingCheck<ARPayment.pMInstanceID>(sender, row, PXPersistingCheck.Nothing);
						}
					}
				}
				else
				{
					// For non-"CCD" methods the terminal is hidden, and PMInstanceID is shown
					// unless NewCard is true.
					PXUIFieldAttribute.SetVisible<VCPARPaymentCP.usrSelectedTerminal>(sender, row, false);
					PXUIFieldAttribute.SetVisible<ARPayment.pMInstanceID>(sender, row, !(row.NewCard == true));
				}
			}
		}
		
	}
}
