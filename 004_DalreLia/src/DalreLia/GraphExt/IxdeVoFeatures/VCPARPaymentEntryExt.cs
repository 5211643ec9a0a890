/*
 * Keeps an AR payment's card processing center, customer payment method (PMInstanceID) and cash
 * account consistent with each other as the user edits the payment. A change of payment method
 * clears the instance and the center and re-defaults the center. That change then fires the center
 * handler, which re-defaults the instance and the cash account. A change of instance re-defaults
 * the cash account through RowUpdated. GetCCProcessingCenterID picks the default center from a
 * fallback chain. CreatePayment, RowUpdating and RowSelecting fill an empty center from the
 * selected customer payment method. The extension loads only when the feature license check
 * passes.
 */
using System;
using System.Diagnostics;
using PX.Data;
using PX.Data.SQLTree;
using PX.Objects.GL;
using PX.Objects.CR;
using PX.Objects.AR;
using PX.Objects.CM.Extensions;
using PX.Objects.CA;
using Branch = PX.Objects.GL.Branch;

using System.Web.Compilation;


using PX.Common;

using PX.Data.EP;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt.IxdeVoFeatures;

using PX.CCProcessing;
using PX.CCProcessing.DAC;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPARPaymentEntryExt : PXGraphExtension<ARPaymentEntry>
    {
        /// <summary>
        /// Any exception thrown by the license check counts as inactive, so the extension is simply
        /// not loaded rather than failing the graph.
        /// </summary>
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            }
            catch { return false; }
        }


        /// <summary>
        /// The base defaulting runs first, and its value is kept unless it is null. The branch's
        /// card cash account is used only when the payment has a payment method and a processing
        /// center equal to the branch account's center. For example, if both centers are "X" and
        /// the base gives null, NewValue becomes UsrCCCashAccountID.
        /// </summary>
        protected void _(Events.FieldDefaulting<ARPayment.cashAccountID> e, PXFieldDefaulting baseMethod)
        {
            baseMethod?.Invoke(e.Cache, e.Args);

            if (e.Row != null)
            {

                ARPayment payment = (ARPayment)e.Row;
                // Goes from the branch to its business account and then to its extension. If any
                // link is missing, branchExt is null, and a non-empty payment center then never
                // equals it.
                Branch branch = Branch.PK.Find(this.Base, payment.BranchID);
                BAccount branch_ba = BAccount.PK.Find(this.Base, branch?.BAccountID);
                var branchExt = branch_ba?.GetExtension<VCPBAccountExt>();

                if (string.IsNullOrWhiteSpace(payment.PaymentMethodID) == false &&
                    string.IsNullOrWhiteSpace(payment.ProcessingCenterID) == false &&
                    payment?.ProcessingCenterID == branchExt?.UsrProcessingCenter)
                {
                    if (e.NewValue == null && branchExt != null && branchExt.UsrCCCashAccountID != null) { e.NewValue = branchExt.UsrCCCashAccountID; }
                }
            }
        }


        /// <summary>
        /// Keeps PMInstanceID only if it points to an existing customer payment method, and
        /// otherwise sets it to null. A value typed in the UI arrives as a string. An unparseable
        /// string leaves pmid at 0 from TryParse, and that 0 is what gets looked up.
        /// </summary>
        protected void _(Events.FieldUpdating<ARPayment.pMInstanceID> e)
        {
            if (e.Row != null)
            {
                if (e.NewValue != null)
                {
                    CustomerPaymentMethod pm;
                    int pmid;

                    if (e.NewValue?.GetType() == typeof(string))
                    {
                        Int32.TryParse((string)e.NewValue, out pmid);
                    }
                    else
                    {
                        pmid = (int)e.NewValue;
                    }

                    pm = CustomerPaymentMethod.PK.Find(this.Base, pmid);

                    if (pm == null) e.NewValue = null;
                }
                else
                {
                    e.NewValue = null;
                }

            }
        }

        /// <summary>
        /// Runs only when PMInstanceID actually changed. The cash account default is raised again
        /// and applied with SetValueExt so that its own update handlers run.
        /// </summary>
        protected void _(Events.RowUpdated<ARPayment> e)
        {
            if (e.Row != null)
            {
                ARPayment row = e.Row;
                ARPayment oldRow = e.OldRow;

                if (oldRow.PMInstanceID != row.PMInstanceID)
                {
                    object newValue;

                    e.Cache.RaiseFieldDefaulting<ARPayment.cashAccountID>(row, out newValue);
                    e.Cache.SetValueExt<ARPayment.cashAccountID>(row, newValue);


                    // NewCard is true only when a center is set and no instance is selected.
                    // SetValue stores it without raising FieldUpdated, so the NewCard handler in
                    // the transaction extension is not triggered from here.
                    row.NewCard = !string.IsNullOrWhiteSpace(row.ProcessingCenterID) && row.PMInstanceID == null;
                    e.Cache.SetValue<ARPayment.newCard>(row, row.NewCard);
                }
            }
        }

        public delegate void CreatePaymentDelegate(ARInvoice ardoc, CurrencyInfo info, DateTime? paymentDate, string aFinPeriod, bool overrideDesc, string paymentType);
        [PXOverride]
        public void CreatePayment(ARInvoice ardoc, CurrencyInfo info, DateTime? paymentDate, string aFinPeriod, bool overrideDesc, string paymentType, CreatePaymentDelegate baseMethod)
        {
            // Lets the base create the payment from the invoice, then fills an empty center from
            // the chosen customer payment method. SetValue avoids the processingCenterID
            // FieldUpdated handler, which would otherwise clear PMInstanceID.
            baseMethod?.Invoke(ardoc, info, paymentDate, aFinPeriod, overrideDesc, paymentType);

            var payment = this.Base.Document.Current;
            if (string.IsNullOrWhiteSpace(payment?.ProcessingCenterID) && payment?.PMInstanceID != null)
            {
                var customerPaymentMethod = CustomerPaymentMethod.PK.Find(this.Base, payment.PMInstanceID);
                payment.ProcessingCenterID = customerPaymentMethod?.CCProcessingCenterID;
                this.Base.Document.Cache.SetValue<ARPayment.processingCenterID>(payment, customerPaymentMethod?.CCProcessingCenterID);
            }
        }

        /// <summary>
        /// The center is re-defaulted before the cash account because the cash account default
        /// compares the payment's center with the branch's center.
        /// </summary>
        protected virtual void ARPayment_BranchID_FieldUpdated(PXCache cache, PXFieldUpdatedEventArgs e, PXFieldUpdated BaseEvent)
        {
            BaseEvent?.Invoke(cache, e);

            var payment = (ARPayment)e.Row;
            if (payment != null)
            {
                Debug.Print("Branch Update Before:" + payment.CashAccountID);
                cache.SetDefaultExt<ARPayment.processingCenterID>(payment);
                cache.SetDefaultExt<ARPayment.cashAccountID>(payment);
                Debug.Print("Branch Update: After" + payment.CashAccountID);
            }
        }

        /// <summary>
        /// For "CCD" payment methods, the center and instance stay editable only on payments and
        /// prepayments not yet authorized or captured, or on refunds not yet refunded. For other
        /// methods the center and the selected terminal are hidden.
        /// </summary>
        protected void ARPayment_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
        {
            if (BaseObject != null) BaseObject(sender, e);
            if (e.Row != null)
            {

                ARPayment row = (ARPayment)e.Row;
                PaymentMethod pm = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
                CCProcessingCenter processingCenter = VCPCCProcessingCenter.PK.Find(Base, row.ProcessingCenterID ?? "");

                if (pm?.PaymentType == "CCD")
                {
                    PXUIFieldAttribute.SetVisible<ARPayment.processingCenterID>(sender, row, true);
                    PXUIFieldAttribute.SetEnabled<ARPayment.processingCenterID>(sender, row, ((row.DocType == ARDocType.Payment || row.DocType == ARDocType.Prepayment) &&
                                                                              row.IsCCAuthorized != true && row.IsCCCaptured != true) ||
                                                                             (row.DocType == ARDocType.Refund && row.IsCCRefunded != true));
                    PXUIFieldAttribute.SetEnabled<ARPayment.pMInstanceID>(sender, row, ((row.DocType == ARDocType.Payment || row.DocType == ARDocType.Prepayment) &&
                                                                                        row.IsCCAuthorized != true && row.IsCCCaptured != true) ||
                                                                                       (row.DocType == ARDocType.Refund && row.IsCCRefunded != true));
                }
                else
                {
                    PXUIFieldAttribute.SetVisible<ARPayment.processingCenterID>(sender, row, false);
                    PXUIFieldAttribute.SetEnabled<ARPayment.processingCenterID>(sender, row, false);
                    PXUIFieldAttribute.SetVisible<VCPARPaymentCP.usrSelectedTerminal>(sender, row, false);
                }
            }
        }

        /// <summary>
        /// A new center invalidates the chosen instance, so the instance is cleared and
        /// re-defaulted, and then the cash account is re-defaulted.
        /// </summary>
        protected void _(Events.FieldUpdated<ARPayment.processingCenterID> e)
        {

            if (e.Row is ARPayment payment)
            {
                payment.PMInstanceID = null;
                object newValue;
                e.Cache.RaiseFieldDefaulting<ARPayment.pMInstanceID>(payment, out newValue);
                e.Cache.SetValueExt<ARPayment.pMInstanceID>(payment, newValue);

                e.Cache.SetDefaultExt<ARPayment.cashAccountID>(payment);

                if (payment.DocType == ARPaymentType.Refund)
                {
                    // When a refund has no center but references an external transaction, the
                    // center comes from that processing transaction. SetValue writes it without
                    // re-entering this handler.
                    if (!string.IsNullOrWhiteSpace(payment.RefTranExtNbr) && string.IsNullOrWhiteSpace(payment.ProcessingCenterID))
                    {
                        var refund_proctran = VCPCCProcTran.UK.Find(this.Base, payment.RefTranExtNbr);
                        if (refund_proctran != null)
                        {
                            payment.ProcessingCenterID = refund_proctran.ProcessingCenterID;
                            e.Cache.SetValue<ARPayment.processingCenterID>(payment, refund_proctran.ProcessingCenterID);
                        }
                    }

                    // A refund that ends up with a center is marked as a card payment.
                    if ((payment.IsCCPayment ?? false) == false && string.IsNullOrWhiteSpace(payment.ProcessingCenterID) == false)
                    {
                        payment.IsCCPayment = true;
                        e.Cache.SetValue<ARPayment.isCCPayment>(payment, true);
                    }
                }
            }
        }

        protected void _(Events.FieldUpdated<ARPayment.paymentMethodID> e)
        {
            if (e.Row != null)
            {
                ARPayment payment = (ARPayment)e.Row;
                // Both dependent fields are cleared before the center is re-defaulted, so
                // GetCCProcessingCenterID does not return the old center. SetValueExt then fires
                // the center handler, which re-defaults the instance and the cash account.
                payment.PMInstanceID = null;
                payment.ProcessingCenterID = null;
                object newValue;
                e.Cache.RaiseFieldDefaulting<ARPayment.processingCenterID>(payment, out newValue);
                e.Cache.SetValueExt<ARPayment.processingCenterID>(payment, newValue);
            }
        }
        protected void _(Events.FieldDefaulting<ARPayment.processingCenterID> e)
        {

            if (e.Row != null)
            {
                ARPayment payment = (ARPayment)e.Row;


                PaymentMethod pm = VCPPaymentMethod.PK.Find(Base, payment.PaymentMethodID);
                // Only "CCD" payment methods get a computed center, while other methods keep
                // whatever NewValue already holds.
                if (pm?.PaymentType == "CCD") e.NewValue = GetCCProcessingCenterID(Base, payment);
            }
        }

        /// <summary>
        /// Returns the existing center when one is set. Otherwise, for a "CCD" method, it tries
        /// these sources in order: the customer's default payment method for this method, the
        /// branch account's UsrProcessingCenter, the organization account's UsrProcessingCenter,
        /// and the method's default processing center. If nothing matches, it returns the original
        /// value, which may be null.
        /// </summary>
        public static string GetCCProcessingCenterID(PXGraph Base, ARPayment arPayment)
        {
            string NewValue = arPayment?.ProcessingCenterID;
            if (arPayment != null)
            {
                if (!string.IsNullOrWhiteSpace(arPayment.PaymentMethodID) && string.IsNullOrWhiteSpace(arPayment.ProcessingCenterID))
                {
                    PaymentMethod pm = VCPPaymentMethod.PK.Find(Base, arPayment.PaymentMethodID);
                    if (pm?.PaymentType == "CCD")
                    {

                        CustomerPaymentMethod customerPaymentMethod = VCPCustomerPaymentMethodExt.Default.Find(Base, arPayment.CustomerID, pm.PaymentMethodID);
                        if (customerPaymentMethod != null)
                        {
                            return customerPaymentMethod.CCProcessingCenterID;
                        }
                        else
                        {
                            Branch branch = Branch.PK.Find(Base, arPayment.BranchID ?? 0);
                            BAccount branch_ba = BAccount2.PK.Find(Base, branch?.BAccountID ?? 0);

                            if (branch_ba != null)
                            {
                                var branchExt = branch_ba != null ? PXCacheEx.GetExtension<VCPBAccountExt>(branch_ba) : null;
                                if (!string.IsNullOrWhiteSpace(branchExt.UsrProcessingCenter))
                                {
                                    return branchExt?.UsrProcessingCenter;

                                }
                                else
                                {
                                    var Organization = PX.Objects.GL.DAC.Organization.PK.Find(Base, branch?.OrganizationID ?? 0);
                                    BAccount Organization_ba = BAccount.PK.Find(Base, Organization?.BAccountID ?? 0);
                                    // The organization account is looked up both as BAccount and
                                    // as BAccount2. The BAccount2 extension is used only when the
                                    // BAccount one is null.
                                    BAccount Organization_ba2 = BAccount2.PK.Find(Base, Organization?.BAccountID ?? 0);
                                    var organizationExt = Organization_ba != null ? PXCacheEx.GetExtension<VCPBAccountExt>(Organization_ba) : null;
                                    if (organizationExt == null)
                                    {
                                        organizationExt = Organization_ba2 != null ? PXCacheEx.GetExtension<VCPBAccountExt>(Organization_ba2) : null;
                                    }
                                    if (!string.IsNullOrWhiteSpace(organizationExt?.UsrProcessingCenter))
                                    {
                                        return organizationExt.UsrProcessingCenter;
                                    }
                                }
                            }

                            // Reached when the branch account is missing or when neither the
                            // branch nor the organization names a center.
                            CCProcessingCenterPmntMethod pcDefault = VCPCCProcessingCenterPmntMethod.Default.Find(Base, pm.PaymentMethodID, true);



                            if (pcDefault != null) { return pcDefault.ProcessingCenterID; }

                        }
                    }
                }
            }

            return NewValue;
        }

        /// <summary>
        /// Limits the center selector to active centers that are actively linked to the payment's
        /// current method. With ValidateValue false, a stored center outside that list is not
        /// rejected.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PXSelector(typeof(
            Search2<CCProcessingCenter.processingCenterID,
                InnerJoin<CCProcessingCenterPmntMethod, On<CCProcessingCenterPmntMethod.processingCenterID, Equal<CCProcessingCenter.processingCenterID>>>,
                Where<CCProcessingCenterPmntMethod.paymentMethodID, Equal<Current<ARPayment.paymentMethodID>>,
                    And<CCProcessingCenterPmntMethod.isActive, Equal<True>,
                    And<CCProcessingCenter.isActive, Equal<True>>>>>)
            , DescriptionField = typeof(CCProcessingCenter.name),
                ValidateValue = false)]
        protected virtual void _(Events.CacheAttached<ARPayment.processingCenterID> e)
        {

        }
        /// <summary>
        /// Works on NewRow so that an empty center is filled from the customer payment method
        /// before the update is committed. SetValue keeps the center handler, which clears
        /// PMInstanceID, from running.
        /// </summary>
        protected void _(Events.RowUpdating<ARPayment> e)
        {
            if (e.Row != null)
            {
                ARPayment row = e.NewRow;

                if (string.IsNullOrWhiteSpace(row.ProcessingCenterID) && row.PMInstanceID != null)
                {
                    CustomerPaymentMethod pm = CustomerPaymentMethod.PK.Find(this.Base, row.PMInstanceID);

                    row.ProcessingCenterID = pm?.CCProcessingCenterID;

                    e.Cache.SetValue<ARPayment.processingCenterID>(row, pm?.CCProcessingCenterID);

                }
            }
        }

        protected void _(Events.RowSelecting<ARPayment> e)
        {
            if (e.Row != null)
            {
                ARPayment row = e.Row;

                // The lookup runs inside a PXConnectionScope, because database reads during
                // RowSelecting need their own connection scope.
                using (new PXConnectionScope())
                {
                    if (string.IsNullOrWhiteSpace(row.ProcessingCenterID) && row.PMInstanceID != null)
                    {
                        CustomerPaymentMethod pm = CustomerPaymentMethod.PK.Find(this.Base, row.PMInstanceID);

                        row.ProcessingCenterID = pm?.CCProcessingCenterID;

                        e.Cache.SetValue<ARPayment.processingCenterID>(row, pm?.CCProcessingCenterID);
                    }
                }
            }
        }

    }
}
