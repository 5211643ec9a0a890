/*
 * Makes a cash sale pick up a card processing center and cash account from customer, branch,
 * company or payment method defaults, and lets the user open a popup that creates a new card.
 * Updates cascade in a chain: a new payment method clears the card and center and re-defaults the
 * center; a new center clears and re-defaults the card; a new card clears the external transaction
 * number and re-defaults the cash account. The center default comes from GetCCProcessingCenterID.
 * Row selection shows the center field and the New Card button only for credit card payment
 * methods.
 */
using System;
using PX.Common;
using PX.Data;
using PX.Data.BQL;
using PX.Data.BQL.Fluent;
using PX.Data.WorkflowAPI;
using PX.Objects.AR;
using PX.Objects.AR.Standalone;
using PX.Objects.CA;
using PX.Objects.CM;
using PX.Objects.CR;
using PX.Objects.CR.Extensions;
using PX.Objects.CS;
using PX.Objects.GL;
using PX.Objects.GL.DAC;
using PX.Objects.GL.FinPeriods.TableDefinition;
using DalreLia.DAC;
using DalreLia.DACExt;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.GraphExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
	public class VCPARCashSaleEntryExt : PXGraphExtension<ARCashSaleEntry>
	{
		/// <summary>
		/// Any exception from the license check counts as inactive, so the extension is switched
		/// off instead of breaking the screen.
		/// </summary>
		public static bool IsActive() {
			try {
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			} catch {
				return false;
			}
		}

		#region Action

		public PXAction<ARCashSale> NewCard;

		#endregion

		#region Event Handler

		protected void _(Events.FieldUpdated<ARCashSale.paymentMethodID> e)
		{
			if (e.Row == null)
				return;

			ARCashSale row = (ARCashSale)e.Row;
			// Both values are cleared before defaulting because GetCCProcessingCenterID looks up a
			// center only while ProcessingCenterID is blank, and returns an empty string
			// otherwise.
			row.PMInstanceID = default(int?);
			row.ProcessingCenterID = null;
			object newValue;
			e.Cache.RaiseFieldDefaulting<ARCashSale.processingCenterID>(row, out newValue);
			// SetValueExt raises FieldUpdated for the center, so the handler below then clears and
			// re-defaults the card.
			e.Cache.SetValueExt<ARCashSale.processingCenterID>(row, newValue);
		}
		protected void _(Events.FieldDefaulting<ARCashSale.cashAccountID> e, PXFieldDefaulting baseMethod)
		{
			// The base default runs first, and the branch's card cash account is used only when
			// that leaves the value null.
			baseMethod?.Invoke(e.Cache, e.Args);

			if (e.Row == null)
				return;

			ARCashSale doc = (ARCashSale)e.Row;
			VCPARRegister ext = doc.GetExtension<VCPARRegister>();
			PX.Objects.GL.Branch branch = PX.Objects.GL.Branch.PK.Find(Base, doc.BranchID);
			PX.Objects.CR.BAccount bAccount = PX.Objects.CR.BAccount.PK.Find(Base, branch?.BAccountID);
			VCPBAccountExt bAccExt = bAccount?.GetExtension<VCPBAccountExt>();


			// Example: the sale's center is "X" and the branch account's UsrProcessingCenter is
			// also "X", so its UsrCCCashAccountID fills a null default. If the centers differ, the
			// base default stays.
			if (!String.IsNullOrWhiteSpace(doc.PaymentMethodID) && !String.IsNullOrWhiteSpace(doc.ProcessingCenterID) && doc.ProcessingCenterID == bAccExt?.UsrProcessingCenter)
			{
				if (e.NewValue == null && bAccExt?.UsrCCCashAccountID != null)
				{
					e.NewValue = bAccExt.UsrCCCashAccountID;
				}
			}
		}

		protected void _(Events.FieldUpdated<ARCashSale.processingCenterID> e)
		{
			if (e.Row == null)
				return;

			ARCashSale row = (ARCashSale)e.Row;
			row.PMInstanceID = default(int?);
			object value;
			// Re-defaulting through SetValueExt raises the card FieldUpdated handler, which in
			// turn re-defaults the cash account against the current center.
			e.Cache.RaiseFieldDefaulting<ARCashSale.pMInstanceID>(row, out value);
			e.Cache.SetValueExt<ARCashSale.pMInstanceID>(row, value);
		}

		protected virtual void ARCashSale_PMInstanceID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseMethod)
		{
			ARCashSale doc = (ARCashSale)e.Row;
			if (doc != null)
			{
				// The previous external transaction number is cleared so it does not stay on a
				// different card. The cash account is then re-defaulted through the handler above.
				sender.SetValueExt<PX.Objects.AR.ARPayment.refTranExtNbr>(e.Row, null);
				sender.SetDefaultExt<PX.Objects.AR.Standalone.ARCashSale.cashAccountID>(e.Row);
			}
		}

		#endregion

		#region Function
		protected void _(Events.FieldDefaulting<ARCashSale.processingCenterID> e)
        {
			if (e.Row == null)
				return;

			ARCashSale doc = (ARCashSale)e.Row;
			// When no source yields a center, an empty string is stored rather than null.
			e.NewValue = GetCCProcessingCenterID(Base, doc);
		}

		#endregion

		#region CacheAttached

		#region ARCashSale

		/// <summary>
		/// The selector lists only active centers linked to the current payment method.
		/// ValidateValue = false keeps a stored center that is not in that list.
		/// </summary>
		[PXMergeAttributes(Method = MergeMethod.Merge)]
		[PXUIField(DisplayName = "Proc. Center ID", Visible = false)]
		[PXSelector(typeof(Search2<CCProcessingCenter.processingCenterID,
			InnerJoin<CCProcessingCenterPmntMethod, On<CCProcessingCenter.processingCenterID, Equal<CCProcessingCenterPmntMethod.processingCenterID>>>,
			Where<CCProcessingCenter.isActive, Equal<True>,
				And<CCProcessingCenterPmntMethod.paymentMethodID, Equal<Current<ARCashSale.paymentMethodID>>>>>), ValidateValue = false)]
		protected void _(Events.CacheAttached<ARCashSale.processingCenterID> e)
		{
		}

		#endregion

		#endregion

		#region Event Handler
		protected void ARCashSale_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
		{
			if (BaseObject != null)
				BaseObject(sender, e);

			if (e.Row != null)
			{
				ARCashSale doc = (ARCashSale)(e.Row);

				PaymentMethod paymentMethodDetails = VCPPaymentMethod.PK.Find(Base,
					doc.PaymentMethodID);

				// The card is made optional on every row selection, whatever the payment type.
				PXUIFieldAttribute.SetRequired<ARPayment.pMInstanceID>(sender, false);
				if (paymentMethodDetails?.PaymentType == PaymentMethodType.CreditCard)
				{
					// For credit card methods the button shows only while the sale is in CCHold
					// status.
					NewCard.SetVisible(doc.Status == ARDocStatus.CCHold);
					PXUIFieldAttribute.SetVisible<ARCashSale.processingCenterID>(sender, doc, true);
				}
				else
				{
					NewCard.SetVisible(false);
					PXUIFieldAttribute.SetVisible<ARCashSale.processingCenterID>(sender, doc, false);
				}
			}
		}
		#endregion

		#region New Card

		[PXUIField(DisplayName = "New Card", MapEnableRights = PXCacheRights.Update, MapViewRights = PXCacheRights.Select, Visible = true)]
		[PXButton(ImageKey = PX.Web.UI.Sprite.Main.AddNew, CommitChanges = true, OnClosingPopup = PXSpecialButtonType.Refresh)]
		public virtual void newCard()
		{
			// A zero or negative balance only marks the amount field with an error. Execution
			// continues into the checks below.
			if (Base.Document.Current.CuryDocBal <= 0)
			{
				Base.Document.Cache.RaiseExceptionHandling<ARCashSale.curyDocBal>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));
			}

			// An unsaved sale gets a warning only, since the new card records the sale's reference
			// number.
			if (Base.Document.Current.RefNbr.Trim() == "<NEW>".Trim())
			{
				Base.Document.View.Ask("Warning", "Save the Payment before Capture CC Payments.", MessageButtons.OK);

			}
			else if (Base.Document.Current.CuryDocBal > 0)
			{
				// The card is reset and the sale saved before the popup, so the stored reference
				// is final.
				Base.Document.Current.PMInstanceID = 0;
				Base.Document.Update(Base.Document.Current);
				Base.Save.Press();
				var target = PXGraph.CreateInstance<PX.Objects.AR.CustomerPaymentMethodMaint>();
				PX.Objects.AR.CustomerPaymentMethod newCustomerPaymentMethod = new PX.Objects.AR.CustomerPaymentMethod()
				{
					BAccountID = Base.Document.Current.CustomerID
				};
				// The card starts as a record for the sale's customer. The center and payment
				// method are then copied from the sale, as empty strings when missing, and the
				// sale's type and number are stamped on the card extension.
				newCustomerPaymentMethod = target.CustomerPaymentMethod.Cache.Insert(newCustomerPaymentMethod) as PX.Objects.AR.CustomerPaymentMethod;

				newCustomerPaymentMethod.CCProcessingCenterID = Base.Document.Current?.ProcessingCenterID ?? string.Empty;
				newCustomerPaymentMethod.PaymentMethodID = Base.Document.Current?.PaymentMethodID ?? string.Empty;
				VCPCustomerPaymentMethodExt newCustomerPaymentMethodExt = newCustomerPaymentMethod.GetExtension<VCPCustomerPaymentMethodExt>();
				newCustomerPaymentMethodExt.UsrCreatedOnDocType = Base.Document.Current.DocType;
				newCustomerPaymentMethodExt.UsrCreatedOnDocNumber = Base.Document.Current.RefNbr;
				target.CustomerPaymentMethod.Update(newCustomerPaymentMethod);
				// The redirect opens the card screen in a popup. The button's OnClosingPopup =
				// Refresh reloads the sale when the popup closes.
				throw new PXPopupRedirectException(target, "New Card", true);


			}
			else
			{
				// This is reached only for a saved sale whose balance is not positive, so the
				// amount error is raised again.
				Base.Document.Cache.RaiseExceptionHandling<ARCashSale.curyDocBal>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));

			}
		}
		#endregion

		#region Static
		/// <summary>
		/// A lookup runs only for a credit card payment method with a blank center. It tries the
		/// customer's default card, then the branch account, then the company account, then the
		/// payment method's default center. An empty string is returned when nothing matches.
		/// </summary>
		public static string GetCCProcessingCenterID(PXGraph Base, ARCashSale cashSale)
		{
			string CCProcessingCenterID = "";
			if (cashSale != null)
			{

				if (String.IsNullOrWhiteSpace(cashSale.PaymentMethodID) == false && String.IsNullOrWhiteSpace(cashSale.ProcessingCenterID) == true)
				{
					PaymentMethod paymentMethodDetails = VCPPaymentMethod.PK.Find(Base,
						cashSale.PaymentMethodID);

					if (paymentMethodDetails?.PaymentType == PaymentMethodType.CreditCard)
					{
						CustomerPaymentMethod defaultCPM = VCPCustomerPaymentMethodExt.Default.Find(Base, cashSale.CustomerID, paymentMethodDetails.PaymentMethodID);

						if (defaultCPM != null)
						{
							//1.Find by Customer 
							return defaultCPM.CCProcessingCenterID;
						}

						PX.Objects.GL.Branch branch = PX.Objects.GL.Branch.PK.Find(Base, cashSale.BranchID ?? 0);
						// The company step runs only when the branch account itself is found.
						PX.Objects.CR.BAccount bAccount = PX.Objects.CR.BAccount2.PK.Find(Base, branch?.BAccountID ?? 0);
						if (bAccount != null)
						{
							VCPBAccountExt bAccountExt = bAccount?.GetExtension<VCPBAccountExt>();
							if (!String.IsNullOrWhiteSpace(bAccountExt?.UsrProcessingCenter))
							{
								//Find by Branch
								return bAccountExt?.UsrProcessingCenter;
							}
							else
							{
								//Find by Company
								PX.Objects.GL.DAC.Organization company = PX.Objects.GL.DAC.Organization.PK.Find(Base, branch?.OrganizationID ?? 0);
								PX.Objects.CR.BAccount companyBAccount = PX.Objects.CR.BAccount.PK.Find(Base, company.BAccountID ?? 0);
								PX.Objects.CR.BAccount organizationBAccount = PX.Objects.CR.BAccount2.PK.Find(Base, company?.BAccountID ?? 0);
								// The extension from the BAccount lookup is preferred, with the
								// BAccount2 lookup used as fallback.
								VCPBAccountExt organizationBAccountExt = companyBAccount?.GetExtension<VCPBAccountExt>() ?? organizationBAccount?.GetExtension<VCPBAccountExt>();
								if (!String.IsNullOrWhiteSpace(organizationBAccountExt?.UsrProcessingCenter))
								{
									return organizationBAccountExt?.UsrProcessingCenter;
								}
							}

						}

						// As the last resort, the default center configured for the payment method
						// is used.
						CCProcessingCenterPmntMethod defaultSettings = VCPCCProcessingCenterPmntMethod.Default.Find(Base, paymentMethodDetails.PaymentMethodID, true);
						if (defaultSettings != null)
						{
							return defaultSettings.ProcessingCenterID;
						}
					}
				}
			}

			return CCProcessingCenterID;
		}
		#endregion
	}
}
