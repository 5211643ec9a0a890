/*
 * Adds card-payment handling to the sales order invoice screen: it picks a credit card processing
 * center for the invoice and for its quick payment, and offers a button that opens a new customer
 * card in a popup. Changing the payment method clears the center and defaults it again through
 * GetCCProcessingCenterID. That default then cascades into the saved card (PMInstanceID) and the
 * cash account through the chained FieldUpdated and FieldDefaulting handlers below. The quick
 * payment follows the same chain with its own fields and a stricter center lookup. Row events show
 * or hide the center field and the button for payment type "CCD" only.
 */
using System;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Objects.GL;
using PX.Objects.GL.DAC;
using PX.Objects.SO;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
	public class VCPSOInvoiceEntryExt : PXGraphExtension<SOInvoiceEntry>
	{
        /// <summary>
        /// The extension runs only while the usrIxdeVoFeatures feature is licensed; any exception
        /// from the licensing check turns the extension off rather than failing the graph.
        /// </summary>
        public static bool IsActive() 
        {
	      try
	      {
		      var result = Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
		      return result;
	      }
	      catch
	      {
		      return false;
	      }
        }
		
        
		protected void _(Events.FieldUpdated<SOInvoice.paymentMethodID> e)
		{
            if (e.Row == null)
                return;

			var Row = (SOInvoice)e.Row;
			var invoiceExt = Row.GetExtension<VCPSOInvoice>();
			// Clearing the card and the center first makes the defaulting below start from an
			// empty field, so the lookup sees no existing center and walks its whole fallback
			// chain.
			Row.PMInstanceID = null;
			invoiceExt.UsrCCProcessingCenterID = null;
			// SetValueExt raises FieldUpdated for usrCCProcessingCenterID, which clears
			// PMInstanceID again and defaults it for the new center.
			e.Cache.RaiseFieldDefaulting<VCPSOInvoice.usrCCProcessingCenterID>(Row, out var newValue);
			e.Cache.SetValueExt<VCPSOInvoice.usrCCProcessingCenterID>(Row, newValue);
		}

		/// <summary>
		/// Button that creates a customer card for the current invoice and opens it in a popup; the
		/// Refresh on closing re-reads the invoice afterwards.
		/// </summary>
		public PXAction<SOInvoice> NewCard;
		[PXUIField(DisplayName = "New Card", MapViewRights = PXCacheRights.Select, MapEnableRights = PXCacheRights.Update, Visible = true)]
		[PXButton(ImageKey = "AddNew", OnClosingPopup = PXSpecialButtonType.Refresh, CommitChanges = true)]
		
        public virtual void newCard()
		{
		  #region Validation HoldPayment
			// A zero or negative unpaid balance only marks the balance field with an error;
			// execution still continues into the checks below.
			if (Base.Document.Current.CuryUnpaidBalance <= 0m)
			{
				Base.Document.Cache.RaiseExceptionHandling<PX.Objects.AR.ARInvoice.curyUnpaidBalance>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));
			}
			// Unsaved documents carry the "<NEW>" reference, so no card is created until the
			// invoice has a real number.
			if (Base.Document.Current.RefNbr.Trim() == "<NEW>".Trim())
			{
				Base.Document.View.Ask("Warning", "Save the Payment before Capture CC Payments.", MessageButtons.OK);
			}
			else {

				if (Base.Document.Current.CuryUnpaidBalance > 0m)
				{
					// The invoice is saved without a selected card before the popup opens, because
					// the redirect below leaves this graph.
					Base.Document.Current.PMInstanceID = null;
					Base.Document.Update(Base.Document.Current);
					Base.Save.Press();
					CustomerPaymentMethodMaint CCGraphNew = PXGraph.CreateInstance<CustomerPaymentMethodMaint>(); //Create the new Graph
					CustomerPaymentMethod paymentMethod = new CustomerPaymentMethod() { BAccountID = Base.Document.Current.CustomerID };
					// The row is inserted with only the customer, then the payment method and the
					// center are each set through Update. That way the card graph's field events
					// run for each value in turn.
					paymentMethod = (CustomerPaymentMethod)CCGraphNew.CustomerPaymentMethod.Cache.Insert(paymentMethod);
					paymentMethod.PaymentMethodID = Base.Document.Current.PaymentMethodID ?? "";
          			paymentMethod = CCGraphNew.CustomerPaymentMethod.Update(paymentMethod);

					// With no current SO document or no center on it, the card gets an empty
					// center.
					paymentMethod.CCProcessingCenterID = Base.SODocument.Current?.GetExtension<VCPSOInvoice>()?.UsrCCProcessingCenterID ?? String.Empty;
					paymentMethod = CCGraphNew.CustomerPaymentMethod.Update(paymentMethod);
			
				// Tags the card with the invoice's document type and reference number, so the card
				// can be traced back to the invoice that created it.
				DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt paymentMethodExt = paymentMethod.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt>();
				paymentMethodExt.UsrCreatedOnDocType = Base.Document.Current.DocType;
				paymentMethodExt.UsrCreatedOnDocNumber = Base.Document.Current.RefNbr;
				CCGraphNew.CustomerPaymentMethod.Update(paymentMethod);
				

					// Throwing the redirect exception is how the platform opens CCGraphNew as a
					// popup; nothing after this line runs.
					throw new PXPopupRedirectException(CCGraphNew, "New Card", true);
				}
				else
				{
					Base.Document.Cache.RaiseExceptionHandling<PX.Objects.AR.ARInvoice.curyUnpaidBalance>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));
				}
			}
			#endregion
		}

		/// <summary>
		/// Resolves the default processing center for the invoice. It tries the customer's default
		/// card for the payment method first, then the branch's business account, then the
		/// organization's business account, and last the payment method's default center. Empty is
		/// returned when the invoice is null, the payment method is blank, a center is already set,
		/// or the type is not "CCD". Base must be an SOInvoiceEntry, since it is cast to read the
		/// current document's branch.
		/// </summary>
		public static string GetCCProcessingCenterID(PXGraph Base, SOInvoice soInvoice)
		{
			string result = "";
			if (soInvoice != null)
			{
				var invoice = ((SOInvoiceEntry)Base).Document.Current;

				var soInvoiceExt = soInvoice.GetExtension<VCPSOInvoice>();

				if (!String.IsNullOrWhiteSpace(soInvoice.PaymentMethodID) &&
					String.IsNullOrWhiteSpace(soInvoiceExt.UsrCCProcessingCenterID))
				{
					var paymentMethod = VCPPaymentMethod.PK.Find(Base, soInvoice.PaymentMethodID);

					if (paymentMethod?.PaymentType == "CCD")
					{
						var customerCCPInfo = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.Default.Find(Base, soInvoice.CustomerID, paymentMethod.PaymentMethodID);

						if (customerCCPInfo != null)
						{
							return customerCCPInfo.CCProcessingCenterID;
						}
						else
						{
							// Missing branch or business account records propagate nulls through
							// the ?. chain. In that case the lookup falls through to the
							// payment-method default at the end.
							var branch = Branch.PK.Find(Base, invoice.BranchID ?? default);
							var baccountBranch = BAccount2.PK.Find(Base, branch?.BAccountID ?? default);

							if (baccountBranch != null)
							{
								var branchExt = baccountBranch?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>();
								if (!String.IsNullOrWhiteSpace(branchExt.UsrProcessingCenter))
								{
									return branchExt?.UsrProcessingCenter;
								}
								else
								{
									// The organization extension is read from the BAccount record,
									// falling back to the BAccount2 record for the same key.
									var organization = PX.Objects.GL.DAC.Organization.PK.Find(Base, branch?.OrganizationID ?? default);
									var organizationBaccount = PX.Objects.CR.BAccount.PK.Find(Base, organization?.BAccountID ?? default);

									var baccountOrganization = BAccount2.PK.Find(Base, organization?.BAccountID ?? default);
									var organizationExt = organizationBaccount?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>() ??
															baccountOrganization?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>();

									if (!String.IsNullOrWhiteSpace(organizationExt?.UsrProcessingCenter))
									{
										return organizationExt.UsrProcessingCenter;
									}

								}
								
							}

							// Reached when the branch and organization give no center, as well as
							// when the branch account is missing.
							var paymentMethodProcessingCenterDefault = DalreLia.DACExt.IxdeVoFeatures.VCPCCProcessingCenterPmntMethod.Default.Find(Base, paymentMethod?.PaymentMethodID, true);

							if (paymentMethodProcessingCenterDefault != null)
							{
								return paymentMethodProcessingCenterDefault.ProcessingCenterID;
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Quick-payment variant of the lookup. It reads the payment method and existing center
		/// from quickPayment instead of the invoice extension, and quickPayment must be non-null
		/// whenever soInvoice is. Unlike the invoice version, a branch or organization center is
		/// only used if a CCProcessingCenterPmntMethod row links it to this payment method. For
		/// example, if the branch center is linked only to another payment method, the lookup moves
		/// on to the organization.
		/// </summary>
		public static string GetCCProcessingCenterID(PXGraph Base, SOInvoice soInvoice, SOQuickPayment quickPayment)
		{
			string result = "";
			if (soInvoice != null)
			{
				var invoice = ((SOInvoiceEntry)Base).Document.Current;

				if (!String.IsNullOrWhiteSpace(quickPayment.PaymentMethodID) &&
					String.IsNullOrWhiteSpace(quickPayment.ProcessingCenterID))
				{
					var paymentMethod = VCPPaymentMethod.PK.Find(Base, quickPayment.PaymentMethodID);

					if (paymentMethod?.PaymentType == "CCD")
					{
						var customerCCPInfo = DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt.Default.Find(Base, soInvoice.CustomerID, paymentMethod.PaymentMethodID);

						if (customerCCPInfo != null)
						{
							return customerCCPInfo.CCProcessingCenterID;
						}
						else
						{
							var branch = Branch.PK.Find(Base, invoice.BranchID ?? default);
							var baccountBranch = BAccount2.PK.Find(Base, branch?.BAccountID ?? default);

							if (baccountBranch != null)
							{
								var branchExt = baccountBranch?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>();
								var ccpmCenterBranch = PX.Objects.CA.CCProcessingCenterPmntMethod.PK.Find(Base, branchExt?.UsrProcessingCenter, paymentMethod.PaymentMethodID);


								if (!String.IsNullOrWhiteSpace(branchExt.UsrProcessingCenter) && ccpmCenterBranch != null)
								{
									return branchExt?.UsrProcessingCenter;
								}
								else
								{
									var organization = PX.Objects.GL.DAC.Organization.PK.Find(Base, branch?.OrganizationID ?? default);
									var organizationBaccount = PX.Objects.CR.BAccount.PK.Find(Base, organization?.BAccountID ?? default);

									var baccountOrganization = BAccount2.PK.Find(Base, organization?.BAccountID ?? default);
									var organizationExt = organizationBaccount?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>() ??
															baccountOrganization?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>();
									var ccpmCenterOrganization = PX.Objects.CA.CCProcessingCenterPmntMethod.PK.Find(Base, organizationExt?.UsrProcessingCenter, paymentMethod.PaymentMethodID);

									if (!String.IsNullOrWhiteSpace(organizationExt?.UsrProcessingCenter) && ccpmCenterOrganization != null)
									{
										return organizationExt.UsrProcessingCenter;
									}

								}
								
							}

							var paymentMethodProcessingCenterDefault = DalreLia.DACExt.IxdeVoFeatures.VCPCCProcessingCenterPmntMethod.Default.Find(Base, paymentMethod?.PaymentMethodID, true);

							if (paymentMethodProcessingCenterDefault != null)
							{
								return paymentMethodProcessingCenterDefault.ProcessingCenterID;
							}
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// On every update of an invoice with a card but no center, the center is copied from that
		/// card, keeping the two fields consistent. Both the extension property and the cache value
		/// are set.
		/// </summary>
		protected void _(Events.RowUpdating<SOInvoice> e)
		{
			if (e.Row != null)
			{
				var Row = e.NewRow;
				var invoiceExt = Row.GetExtension<VCPSOInvoice>();
				if (String.IsNullOrWhiteSpace(invoiceExt.UsrCCProcessingCenterID) && Row.PMInstanceID.HasValue)
				{
					var paymentMethod = PX.Objects.AR.CustomerPaymentMethod.PK.Find(Base, Row.PMInstanceID);
					invoiceExt.UsrCCProcessingCenterID = paymentMethod?.CCProcessingCenterID;
					e.Cache.SetValue<VCPSOInvoice.usrCCProcessingCenterID>(Row, paymentMethod?.CCProcessingCenterID);
				}
			}
		}

		/// <summary>
		/// Same cascade as the invoice: a new payment method clears the card and center, then
		/// re-defaults the center. That in turn re-defaults the card through the processingCenterID
		/// handler below.
		/// </summary>
		protected void _(Events.FieldUpdated<SOQuickPayment.paymentMethodID> e)
		{
    if (e.Row == null)
        return;

			var Row = (SOQuickPayment)e.Row;
			if (e.OldValue != e.NewValue)
			{
				Row.PMInstanceID = null;
				Row.ProcessingCenterID = null;
				e.Cache.RaiseFieldDefaulting<SOQuickPayment.processingCenterID>(Row, out var newValue);
				e.Cache.SetValueExt<SOQuickPayment.processingCenterID>(Row, newValue);
			}

  		}

		/// <summary>
		/// A center change invalidates the selected card, so PMInstanceID is cleared and defaulted
		/// for the new center.
		/// </summary>
		protected void _(Events.FieldUpdated<SOQuickPayment.processingCenterID> e)
		{
    if (e.Row == null)
        return;

			var Row = (SOQuickPayment)e.Row;
			if (e.OldValue != e.NewValue)
			{
				Row.PMInstanceID = null;
				e.Cache.RaiseFieldDefaulting<SOQuickPayment.pMInstanceID>(Row, out var newValue);
				e.Cache.SetValueExt<SOQuickPayment.pMInstanceID>(Row, newValue);
			}
		}

		/// <summary>
		/// Changing the invoice's center clears its card and defaults a new one. This is the step
		/// that the paymentMethodID handler triggers through SetValueExt.
		/// </summary>
		protected void _(Events.FieldUpdated<VCPSOInvoice.usrCCProcessingCenterID> e)
		{
			if (e.Row == null)
				return;

			var Row = (SOInvoice)e.Row;
			Row.PMInstanceID = null;
			e.Cache.RaiseFieldDefaulting<ARInvoice.pMInstanceID>(Row, out var newValue);
			e.Cache.SetValueExt<ARInvoice.pMInstanceID>(Row, newValue);
		}

		/// <summary>
		/// Fills a missing center from the stored card as rows are read. The PXConnectionScope
		/// opens its own connection, because the find runs while the selecting query is still
		/// active.
		/// </summary>
		protected void _(Events.RowSelecting<SOInvoice> e)
		{
			if (e.Row != null)
			{
				var Row = e.Row;
				var invoiceExt = Row.GetExtension<VCPSOInvoice>();
				using (new PXConnectionScope())
				{
					if (String.IsNullOrWhiteSpace(invoiceExt.UsrCCProcessingCenterID) && Row.PMInstanceID.HasValue)
					{
						var paymentMethod = PX.Objects.AR.CustomerPaymentMethod.PK.Find(Base, Row.PMInstanceID);
						invoiceExt.UsrCCProcessingCenterID = paymentMethod?.CCProcessingCenterID;
						e.Cache.SetValue<VCPSOInvoice.usrCCProcessingCenterID>(Row, paymentMethod?.CCProcessingCenterID);
					}
					
				}
			}
		}

		/// <summary>
		/// The base default runs first. The branch's card cash account is used only if the base
		/// left the account null and the invoice's center equals the branch's processing center.
		/// For example, with branch center X and invoice center X, a branch cash account of 10
		/// becomes the default; with invoice center Y the base result stands.
		/// </summary>
		protected void _(Events.FieldDefaulting<SOInvoice.cashAccountID> e, PXFieldDefaulting baseMethod)
		{
			baseMethod?.Invoke(e.Cache, e.Args);
			if (e.Row != null)
			{
				var Row = (SOInvoice)e.Row;
				var invoiceExt = Row.GetExtension<VCPSOInvoice>();
				var ardocument = Base.Document.Current;
				var ccBranch = Branch.PK.Find(Base, ((ARRegister)ardocument).BranchID);
				var ccBranchExt = PX.Objects.CR.BAccount.PK.Find(Base, ccBranch?.BAccountID)?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>();

				if (!String.IsNullOrWhiteSpace(Row.PaymentMethodID) && !String.IsNullOrWhiteSpace(invoiceExt.UsrCCProcessingCenterID) &&
					invoiceExt?.UsrCCProcessingCenterID == ccBranchExt?.UsrProcessingCenter)
				{
					if (e.NewValue == null && ccBranchExt?.UsrCCCashAccountID != null)
					{
						e.NewValue = ccBranchExt.UsrCCCashAccountID;
					}
				}
			}
		}

		/// <summary>
		/// Quick-payment counterpart of the cash account default, comparing the quick payment's own
		/// center with the branch's.
		/// </summary>
		protected void _(Events.FieldDefaulting<SOQuickPayment.cashAccountID> e, PXFieldDefaulting baseMethod)
		{
			baseMethod?.Invoke(e.Cache, e.Args);
			if (e.Row != null)
			{
				var Row = (SOQuickPayment)e.Row;
				var ardocument = Base.Document.Current;
				var ccBranch = Branch.PK.Find(Base, ((ARRegister)ardocument).BranchID);
				var ccBranchExt = PX.Objects.CR.BAccount.PK.Find(Base, ccBranch?.BAccountID)?.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPBAccountExt>();

				if (!String.IsNullOrWhiteSpace(Row.PaymentMethodID) && !String.IsNullOrWhiteSpace(Row.ProcessingCenterID) &&
					Row?.ProcessingCenterID == ccBranchExt?.UsrProcessingCenter)
				{
					if (e.NewValue == null && ccBranchExt?.UsrCCCashAccountID != null)
					{
						e.NewValue = ccBranchExt.UsrCCCashAccountID;
					}
				}
			}
		}

		/// <summary>
		/// The invoice's center always comes from GetCCProcessingCenterID, which returns empty once
		/// a center is already set.
		/// </summary>
		protected void _(Events.FieldDefaulting<VCPSOInvoice.usrCCProcessingCenterID> e)
		{
			if (e.Row != null)
			{
				var Row = (SOInvoice)e.Row;
				e.NewValue = GetCCProcessingCenterID(Base, Row);
			}
		}

		protected void _(Events.FieldDefaulting<SOQuickPayment.processingCenterID> e)
		{
			if (e.Row != null)
			{
				var Row = (SOQuickPayment)e.Row;
				var paymentMethod = VCPPaymentMethod.PK.Find(Base, Row.PaymentMethodID);
				if (paymentMethod?.PaymentType == "CCD")
				{
					// An existing center is kept, so the lookup only runs for an empty one.
					// Non-"CCD" payment methods leave NewValue untouched.
					e.NewValue = Row.ProcessingCenterID ?? GetCCProcessingCenterID(Base, Base.SODocument.Current, Row);
				}
			}
		}

		/// <summary>
		/// The button and the center field are shown only for "CCD" payment methods. The button is
		/// enabled only once a center is chosen, since the new card is created for that center.
		/// </summary>
		protected void SOInvoice_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
		{
			BaseObject?.Invoke(sender, e);

			if (e.Row != null)
			{
				var Row = (SOInvoice)e.Row;
				var invoiceExt = Row.GetExtension<VCPSOInvoice>();
				var paymentMethod = VCPPaymentMethod.PK.Find(Base, Row.PaymentMethodID);

				if (paymentMethod?.PaymentType == "CCD")
				{
					NewCard.SetVisible(true);
					PXUIFieldAttribute.SetVisible<VCPSOInvoice.usrCCProcessingCenterID>(sender, Row, true);
					NewCard.SetEnabled(!String.IsNullOrWhiteSpace(invoiceExt.UsrCCProcessingCenterID));

				}
				else
				{
					NewCard.SetVisible(false);
					PXUIFieldAttribute.SetVisible<VCPSOInvoice.usrCCProcessingCenterID>(sender, Row, false);

				}
			}
		}

		/// <summary>
		/// The quick payment's center field is shown and editable only for "CCD" payment methods.
		/// </summary>
		protected void SOQuickPayment_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
		{
			BaseObject?.Invoke(sender, e);

			if (e.Row != null)
			{
				var Row = (SOQuickPayment)e.Row;
				var paymentMethod = VCPPaymentMethod.PK.Find(Base, Row.PaymentMethodID);

				if (paymentMethod?.PaymentType == "CCD")
				{
					PXUIFieldAttribute.SetVisible<SOQuickPayment.processingCenterID>(sender, Row, true);
					PXUIFieldAttribute.SetEnabled<SOQuickPayment.processingCenterID>(sender, Row, true);
				}
				else
				{
					PXUIFieldAttribute.SetVisible<SOQuickPayment.processingCenterID>(sender, Row, false);

				}
			}
		}

		/// <summary>
		/// After a card change, a missing cash account is defaulted. NewCard is then set true only
		/// when a center exists and no card is selected; for example, center X with no card gives
		/// true, and center X with card 5 gives false.
		/// </summary>
		protected void SOQuickPayment_PMInstanceID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseMethod)
		{
			if (e.Row != null)
			{
				var Row = (SOQuickPayment)e.Row;
				if (Row.CashAccountID == null)
				{
					sender.RaiseFieldDefaulting<SOQuickPayment.cashAccountID>(Row, out object newValue);
					sender.SetValueExt<SOQuickPayment.cashAccountID>(Row, newValue);
				}

				Row.NewCard = !String.IsNullOrWhiteSpace(Row.ProcessingCenterID) && Row.PMInstanceID == null;
				sender.SetValue<SOQuickPayment.newCard>(Row, Row.NewCard);
			}
		}
	}
}
