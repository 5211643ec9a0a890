/*
 * Extends the AR invoice screen so a credit-card processing center is chosen and kept in step with
 * the payment method, the saved customer card (PMInstanceID) and the cash account, and adds a New
 * Card action. A new payment method clears the card and re-defaults the center. A new center
 * clears and re-defaults the card, and a new card re-defaults the cash account, which takes the
 * branch's card cash account when the centers match. GetCCProcessingCenterID supplies the default
 * center. Row events fill an empty center from the chosen card, and RowSelected shows the center
 * and New Card only for credit-card payment methods.
 */
using PX.Data;
using PX.Objects.AR;
using System.Linq;
using PX.Data.BQL;
using PX.Objects.CA;
using PX.Objects.GL;
using PX.Objects.GL.DAC;
using PX.Objects.CM;
using System;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Objects.CS;
using PX.Objects.CR;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPARInvoiceEntryExt : PXGraphExtension<ARInvoiceEntry>
    {
        /// <summary>
        /// The extension loads only when this feature is licensed; any exception during the check
        /// counts as not active.
        /// </summary>
        public static bool IsActive() { try { return Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>(); } catch { return false; } }
        #region Data Members

        /// <summary>
        /// Backs the New Card action handled by newCard below; RowSelected shows it only for
        /// credit-card payment methods.
        /// </summary>
        public PXAction<ARInvoice> NewCard;
        #endregion

        #region Event Handlers
        #region ARInvoice       

        /// <summary>
        /// Offers only active AR payment methods that are one-per-customer, require processing, or
        /// already have a saved method for the invoice's customer; the left join can give several
        /// rows per method, so GroupBy keeps one.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PXSelector(typeof(
                Search5<PaymentMethod.paymentMethodID,
                LeftJoin<CustomerPaymentMethod,
                On<CustomerPaymentMethod.paymentMethodID, Equal<PaymentMethod.paymentMethodID>,
                And<CustomerPaymentMethod.bAccountID, Equal<Current<ARInvoice.customerID>>>>>,
                Where<PaymentMethod.isActive, Equal<True>,
                And<PaymentMethod.useForAR, Equal<True>,
                And<
                    Where<PaymentMethod.aRIsOnePerCustomer, Equal<True>,
                    Or<PaymentMethod.aRIsProcessingRequired, Equal<True>,
                    Or<Where<CustomerPaymentMethod.pMInstanceID, IsNotNull>>>>>>>,
                Aggregate<
                GroupBy<PaymentMethod.paymentMethodID>>>)
                , DescriptionField = typeof(PaymentMethod.descr))]
        protected void _(Events.CacheAttached<ARInvoice.paymentMethodID> e) { }

        protected void _(Events.FieldUpdated<ARInvoice.paymentMethodID> e)
        {
            if (e.Row != null)
            {
                ARInvoice row = (ARInvoice)e.Row;
                VCPARRegister ext = row.GetExtension<VCPARRegister>();
                // The saved card is cleared because the card lookup at the end of the class
                // filters on payment method.
                row.PMInstanceID = null;
                // The center is blanked before defaulting because GetCCProcessingCenterID returns
                // empty whenever a center is already set.
                ext.UsrCCProcessingCenterID = null;
                object newValue;
                e.Cache.RaiseFieldDefaulting<VCPARRegister.usrCCProcessingCenterID>(row, out newValue);
                // SetValueExt raises FieldUpdated for the center, which in turn re-defaults the
                // card and, through it, the cash account.
                e.Cache.SetValueExt<VCPARRegister.usrCCProcessingCenterID>(row, newValue);
            }
        }

        protected void _(Events.FieldUpdated<ARInvoice.pMInstanceID> e)
        {
            if (e.Row != null)
            {
                ARInvoice row = (ARInvoice)e.Row;
                object newValue;
                // The cash account default depends on the processing center and the branch (see
                // the defaulting handler below), so it is recomputed whenever the card changes.
                e.Cache.RaiseFieldDefaulting<ARInvoice.cashAccountID>(row, out newValue);
                e.Cache.SetValueExt<ARInvoice.cashAccountID>(row, newValue);
            }
        }

        protected void _(Events.FieldUpdated<VCPARRegister.usrCCProcessingCenterID> e)
        {
            if (e.Row != null)
            {
                ARInvoice row = (ARInvoice)e.Row;
                // Cleared first because the card lookup filters on this center; SetValueExt then
                // fires the card handler above.
                row.PMInstanceID = null;
                object newValue;
                e.Cache.RaiseFieldDefaulting<ARInvoice.pMInstanceID>(row, out newValue);
                e.Cache.SetValueExt<ARInvoice.pMInstanceID>(row, newValue);
            }
        }

        protected void _(Events.FieldDefaulting<VCPARRegister.usrCCProcessingCenterID> e)
        {
            if (e.Row != null)
            {
                ARInvoice row = (ARInvoice)e.Row;
                // When nothing is found the default is an empty string, not null.
                e.NewValue = GetCCProcessingCenterID(Base, row);
            }
        }

        protected void ARInvoice_RowSelected(PXCache cache, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
        {
            // The base handler runs first so the visibility set here has the last word.
            if (BaseObject != null) BaseObject(cache, e);
            if (e.Row != null)
            {
                ARInvoice invoice = (ARInvoice)e.Row;
                PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, invoice.PaymentMethodID);

                // A missing payment method leaves paymentMethod null, and the null-conditional
                // comparison then takes the hiding branch.
                if (paymentMethod?.PaymentType == PaymentMethodType.CreditCard)
                {
                    NewCard.SetVisible(true);
                    PXUIFieldAttribute.SetVisible<VCPARRegister.usrCCProcessingCenterID>(cache, e.Row, true);
                }
                else
                {
                    NewCard.SetVisible(false);
                    PXUIFieldAttribute.SetVisible<VCPARRegister.usrCCProcessingCenterID>(cache, e.Row, false);
                }
            }
        }

        #endregion

        #endregion

        #region Actions
        #region NewCustomerPayment

        /// <summary>
        /// Opens the customer payment method screen pre-filled for a new card; CommitChanges posts
        /// pending edits first and OnClosingPopup refreshes the invoice when the popup closes.
        /// </summary>
        [PXUIField(DisplayName = "New Card", MapEnableRights = PXCacheRights.Update, MapViewRights = PXCacheRights.Select, Visible = true)]
        [PXButton(ImageKey = PX.Web.UI.Sprite.Main.AddNew, OnClosingPopup = PXSpecialButtonType.Refresh, CommitChanges = true)]
        public virtual void newCard()
        {
            // This only flags the field; whether the card screen opens is decided by the checks
            // below.
            if (Base.Document.Current.CuryUnpaidBalance <= 0)
            {
                Base.Document.Cache.RaiseExceptionHandling<ARInvoice.curyUnpaidBalance>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));
            }
            // An unsaved invoice still carries the placeholder number, so the user is told to save
            // and nothing else happens.
            if (Base.Document.Current.RefNbr.Trim() == "<NEW>".Trim())
            {
                Base.Document.View.Ask("Warning", "Save the Payment before Capture CC Payments.", MessageButtons.OK);
            }
            else
            {
                if (Base.Document.Current.CuryUnpaidBalance > 0)
                {
                    // The card is cleared and the invoice saved before leaving, so the new card
                    // records the number of a stored document.
                    Base.Document.Current.PMInstanceID = null;
                    Base.Document.Update(Base.Document.Current);
                    Base.Save.Press();
                    // Waits for any long operation started by the save before the other graph is
                    // built.
                    PXLongOperation.WaitCompletion(Base);

                    CustomerPaymentMethodMaint graph = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();

                    CustomerPaymentMethod row = new CustomerPaymentMethod()
                    {
                        BAccountID = Base.Document.Current.CustomerID,
                    };

                    // Inserted with only the customer set; payment method and center are then
                    // applied one Update at a time, each raising that field's events before the
                    // next is set.
                    row = (CustomerPaymentMethod)graph.CustomerPaymentMethod.Cache.Insert(row);

                    row.PaymentMethodID = Base.Document.Current.PaymentMethodID ?? string.Empty;
                    row = graph.CustomerPaymentMethod.Update(row);
                    // Empty string stands in when the invoice has no payment method or center.
                    row.CCProcessingCenterID = Base.Document.Current?.GetExtension<VCPARRegister>()?.UsrCCProcessingCenterID ?? string.Empty;
                    row = graph.CustomerPaymentMethod.Update(row);
                    VCPCustomerPaymentMethodExt rowExt = row.GetExtension<VCPCustomerPaymentMethodExt>();
                    // Links the new card back to the invoice it was created from.
                    rowExt.UsrCreatedOnDocType = Base.Document.Current.DocType;
                    rowExt.UsrCreatedOnDocNumber = Base.Document.Current.RefNbr;
                    graph.CustomerPaymentMethod.Update(row);

                    // Throwing is how the framework opens the card screen as a popup; nothing
                    // after this runs.
                    throw new PXPopupRedirectException(graph, "New Card", true);
                }
                else
                {
                    // Reached for a saved invoice with nothing left to pay.
                    Base.Document.Cache.RaiseExceptionHandling<ARInvoice.curyUnpaidBalance>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));
                }
            }
        }
        #endregion

        #endregion        

        #region Utility

        protected void _(Events.FieldDefaulting<ARInvoice.cashAccountID> e, PXFieldDefaulting baseMethod)
        {
            // The base rule runs first; its result is replaced only when it left the value null.
            if (baseMethod != null) baseMethod(e.Cache, e.Args);
            if (e.Row != null)
            {
                ARInvoice row = (ARInvoice)e.Row;
                VCPARRegister ext = row.GetExtension<VCPARRegister>();

                Branch branch = Branch.PK.Find(Base, row.BranchID);
                BAccount bAccount = BAccount.PK.Find(Base, branch?.BAccountID);
                VCPBAccountExt branchExt = bAccount?.GetExtension<VCPBAccountExt>();

                // Needs a payment method and a center equal to the branch account's processing
                // center, plus a branch card cash account; e.g. center X on both gives the branch
                // account, while X against Y keeps the null.
                if (!string.IsNullOrWhiteSpace(row.PaymentMethodID) &&
                    !string.IsNullOrWhiteSpace(ext.UsrCCProcessingCenterID) && ext?.UsrCCProcessingCenterID == branchExt?.UsrProcessingCenter &&
                    e.NewValue == null && (branchExt?.UsrCCCashAccountID != null))
                {
                    e.NewValue = branchExt.UsrCCCashAccountID;
                }
            }
        }

        /// <summary>
        /// Finds the default center for a credit-card invoice in order: the customer's default
        /// saved method for the payment method, the branch account, the organization account, then
        /// the payment method's default center. Returns empty for a null invoice, no payment
        /// method, an already set center or a non-card method. A customer match is returned even if
        /// its center is null.
        /// </summary>
        public static string GetCCProcessingCenterID(PXGraph Base, ARInvoice invoice)
        {
            string result = string.Empty;
            if (invoice != null)
            {
                VCPARRegister invoiceExt = invoice.GetExtension<VCPARRegister>();
                if (!string.IsNullOrWhiteSpace(invoice.PaymentMethodID) &&
                    string.IsNullOrWhiteSpace(invoiceExt.UsrCCProcessingCenterID))
                {
                    PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, invoice.PaymentMethodID);
                    if (paymentMethod?.PaymentType == PaymentMethodType.CreditCard)
                    {
                        //  1. Try matching on Customer with the Payment Method.
                        CustomerPaymentMethod customerPaymentMethod = VCPCustomerPaymentMethodExt.Default.Find(Base, invoice.CustomerID, paymentMethod.PaymentMethodID);
                        if (customerPaymentMethod != null)
                        {
                            return customerPaymentMethod.CCProcessingCenterID;
                        }

                        // 2. Try Finding at B Account level
                        Branch branch = Branch.PK.Find(Base, invoice.BranchID?? default);
                        BAccount branchAcct = BAccount2.PK.Find(Base, branch?.BAccountID ?? default);
                        if (branchAcct != null)
                        {
                           VCPBAccountExt branchAcctExt = branchAcct?.GetExtension<VCPBAccountExt>();
                            if (!string.IsNullOrWhiteSpace(branchAcctExt.UsrProcessingCenter))
                            {
                                return branchAcctExt?.UsrProcessingCenter;
                            }
                            else
                            {
                                // The organization account is read through both BAccount and
                                // BAccount2, and the extension from the first one found is used.
                                Organization org = Organization.PK.Find(Base, branch?.OrganizationID ?? default);
                                BAccount orgAcct = BAccount.PK.Find(Base, org.BAccountID ?? default);                                
                                branchAcct = BAccount2.PK.Find(Base, org?.BAccountID ?? default);
                                VCPBAccountExt orgAcctExt = orgAcct?.GetExtension<VCPBAccountExt>()?? branchAcct.GetExtension<VCPBAccountExt>();
                                if (!string.IsNullOrWhiteSpace(orgAcctExt?.UsrProcessingCenter))
                                {
                                    return orgAcctExt?.UsrProcessingCenter;
                                }
                            }
                        }
                        // 4. Try finding on PaymentMethod
                        CCProcessingCenterPmntMethod defaultCenter = 
                        VCPCCProcessingCenterPmntMethod.Default.Find(Base, paymentMethod.PaymentMethodID, true);
                        if (defaultCenter != null)
                        {
                            return defaultCenter.ProcessingCenterID;
                        }
                    }
                }
            }
            return result;
        }

        protected void _(Events.RowUpdating<ARInvoice> e)
        {
            if (e.Row != null)
            {
                ARInvoice row = e.NewRow;
                VCPARInvoice rowExt = row.GetExtension<VCPARInvoice>();

                // Before an update is accepted, an empty center on the new row is filled from its
                // saved card, so choosing a card brings its center along.
                if (string.IsNullOrWhiteSpace(rowExt.UsrCCProcessingCenterID) && row.PMInstanceID != null)
                {
                    CustomerPaymentMethod cpm = CustomerPaymentMethod.PK.Find(Base, row.PMInstanceID);
                    rowExt.UsrCCProcessingCenterID = cpm?.CCProcessingCenterID;
                    // SetValue stores the value without raising FieldUpdated, so the center
                    // handler does not clear the card again.
                    e.Cache.SetValue<VCPARInvoice.usrCCProcessingCenterID>(row, cpm?.CCProcessingCenterID);
                }
            }
        }

        /// <summary>
        /// Same fill as RowUpdating, done as rows are read, so invoices stored without a center
        /// show their card's center.
        /// </summary>
        protected void _(Events.RowSelecting<ARInvoice> e)
		{
            if (e.Row != null)
            {
                ARInvoice row = e.Row;
                VCPARInvoice rowExt = row.GetExtension<VCPARInvoice>();
				// RowSelecting runs while the reader is open; the connection scope lets the extra
				// Find query run inside it.
				using (new PXConnectionScope())
				{
                    if (string.IsNullOrWhiteSpace(rowExt.UsrCCProcessingCenterID) && row.PMInstanceID != null)
                    {
                        CustomerPaymentMethod cpm = CustomerPaymentMethod.PK.Find(Base, row.PMInstanceID);
                        rowExt.UsrCCProcessingCenterID = cpm?.CCProcessingCenterID;
                        e.Cache.SetValue<VCPARInvoice.usrCCProcessingCenterID>(row, cpm?.CCProcessingCenterID);
                    }
                }
            }
        }

        /// <summary>
        /// Limits the card to the customer's saved methods with the invoice's payment method and
        /// center, active ones plus the card already set; ValidateValue false keeps a stored card
        /// that no longer fits the filter.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID, Where<CustomerPaymentMethod.bAccountID, Equal<Current2<ARInvoice.customerID>>, And<
                           CustomerPaymentMethod.paymentMethodID, Equal<Current2<ARInvoice.paymentMethodID>>, And<
                           CustomerPaymentMethod.cCProcessingCenterID, Equal<Current2<VCPARRegister.usrCCProcessingCenterID>>,And<
                           Where<CustomerPaymentMethod.isActive, Equal<True>,Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<ARInvoice.pMInstanceID>>>>>>>>>), DescriptionField = typeof(CustomerPaymentMethod.descr), ValidateValue = false)]
        protected virtual void ARInvoice_PMInstanceID_CacheAttached(PXCache cache)
        {
        }
        #endregion
    }
}
