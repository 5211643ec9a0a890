/*
 * Limits which saved customer cards can be picked on sales invoices and their quick payments, and
 * stops sales orders from proposing a card for customers flagged not to store cards. A custom
 * selector builds the allowed card list in PMInstanceRecords. GetRecords, FieldSelecting and
 * FieldVerifying all call it with either the invoice's own payment method and processing center or
 * those of the current quick payment. The selector reads the graph's SODocument and QuickPayment
 * views by name, so those views need current records when it runs. A separate sales order graph
 * extension, turned on by a licensed feature, replaces the card field attributes and clears the
 * card default.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Objects.CS;
using PX.Objects.SO;
using System;
using System.Collections;
using System.Diagnostics;
using System.Linq;
using DalreLia.DACExt;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoDoNotStoreCard
{
    /// <summary>
    /// Selector over customer payment method IDs whose allowed list depends on the row type the
    /// field is on.
    /// </summary>
    [Serializable]
    public class PMInstanceIdSelectorSOInvoiceAttribute : PXCustomSelectorAttribute
    {
        public PMInstanceIdSelectorSOInvoiceAttribute() : base(typeof(CustomerPaymentMethod.pMInstanceID))
        {
        }

        /// <summary>
        /// If any exception occurs while the list is built, the method returns false instead of
        /// letting the exception propagate.
        /// </summary>
        public static bool ValidPMInstanceID(PXGraph graph, SOInvoice so, string PaymentMethodID, string ProcessingCenterID, int? PMInstanceID)
        {
            try
            {
                // Example: if the query returns cards 12 and 15, an ID of 15 gives true and 14
                // gives false.
                return PMInstanceRecords(graph, so, PaymentMethodID, ProcessingCenterID, PMInstanceID).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains(PMInstanceID);
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Picks which payment settings drive the lookup from the name of the table the selector is
        /// attached to.
        /// </summary>
        public virtual IEnumerable GetRecords()
        {
            // A graph without SODocument or QuickPayment views cannot use this method, because
            // both are looked up by name.
            SOInvoice Doc = (SOInvoice)_Graph.Views["SODocument"].Cache.Current;
            VCPSOInvoice docExt = Doc.GetExtension<VCPSOInvoice>();
            SOQuickPayment QP = (SOQuickPayment)_Graph.Views["QuickPayment"].Cache.Current;

            switch (BqlTable.Name)
            {
                case "SOQuickPayment":
                    // On a quick payment, the card list follows the payment's own method and
                    // processing center, while the invoice still supplies the customer and
                    // document keys.
                    return PMInstanceRecords(_Graph, Doc, QP.PaymentMethodID, QP.ProcessingCenterID, QP.PMInstanceID);
                default:
                    // Any other table uses the invoice's payment method and the processing center
                    // stored in its extension.
                    return PMInstanceRecords(_Graph, Doc, Doc.PaymentMethodID, docExt.UsrCCProcessingCenterID,Doc.PMInstanceID);
            }

        }

        /// <summary>
        /// Offers the customer's active cards for the given payment method and processing center.
        /// For a customer flagged not to store cards, only cards created on this document's type
        /// and number pass, unless the card's processing center type does not contain "IxdeVo".
        /// When nothing matches, falls back to the cards used by this document's external
        /// transactions.
        /// </summary>
        public static IEnumerable PMInstanceRecords(PXGraph graph, SOInvoice invoice, string PaymentMethodID, string ProcessingCenterID, int? PMInstanceID)
        {
            Customer customer = Customer.PK.Find(graph, invoice.CustomerID);
            VCPSOInvoice invoiceExt = invoice.GetExtension<VCPSOInvoice>();

            // The customer filter takes the graph's current SOInvoice, not the invoice argument.
            // The arguments fill the Required placeholders in order: payment method, processing
            // center, document type, document number, then the "IxdeVo" text.
            PXResultset<CustomerPaymentMethod> pmSources = PXSelectJoin<CustomerPaymentMethod, InnerJoin<PaymentMethod, On<PaymentMethod.paymentMethodID, Equal<CustomerPaymentMethod.paymentMethodID>>,
                                            InnerJoin<Customer, On<Customer.bAccountID, Equal<CustomerPaymentMethod.bAccountID>>,
                                            LeftJoin<CCProcessingCenter, On<CCProcessingCenter.processingCenterID, Equal<CustomerPaymentMethod.cCProcessingCenterID>>>>>,
                                    Where2<Where<CustomerPaymentMethod.bAccountID, Equal<Current<SOInvoice.customerID>>,
                                            And<CustomerPaymentMethod.paymentMethodID, Equal<Required<SOInvoice.paymentMethodID>>,
                                            And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                                            And<CustomerPaymentMethod.isActive, Equal<boolTrue>>>>>,
                                            And<
                                                Where<VCPCustomerDNSCExt.usrDoNotStoreCreditCard, Equal<False>, Or<VCPCustomerDNSCExt.usrDoNotStoreCreditCard, IsNull,
                                                    Or2<Where<VCPCustomerPaymentMethodExt.usrCreatedOnDocType, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocType>>,
                                                    And<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber>>>>,

                                                        Or<Not<CCProcessingCenter.processingTypeName, Contains<Required<CCProcessingCenter.processingTypeName>>>>>>>>>>.Config.Select(graph, PaymentMethodID, ProcessingCenterID
                                                                                                                    , invoice?.DocType
                                                                                                                    , invoice?.RefNbr
                                                                                                                    , "IxdeVo"
                                                                                                                    );
            // The fallback runs only when the main query finds no card at all.
            if (pmSources.Count == 0)
            {
                // Takes cards from this document's external transactions, newest transaction
                // first, and keeps only those on the invoice extension's processing center. A card
                // used by several transactions appears once per transaction.
                var results = PXSelectJoin<ExternalTransaction,
                    InnerJoin<CCProcTran, On<CCProcTran.transactionID, Equal<ExternalTransaction.transactionID>>,
                    InnerJoin<CustomerPaymentMethod, On<CustomerPaymentMethod.pMInstanceID, Equal<CCProcTran.pMInstanceID>>>>,
                        Where<ExternalTransaction.origRefNbr, Equal<Current<SOInvoice.refNbr>>,
                        And<Where<ExternalTransaction.origDocType, Equal<Current<SOInvoice.docType>>>>>,
                    OrderBy<Desc<ExternalTransaction.transactionID>>>.Config.Select(graph).RowCast<CustomerPaymentMethod>()
                                                                        .Where(r => r.CCProcessingCenterID == invoiceExt.UsrCCProcessingCenterID).ToList();
                // Debug.Print writes only in builds where DEBUG is defined.
                Debug.Print("External Card Count: {0}", results.Count);
                return results;
            }
            return pmSources;
        }

        public override void FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e)
        {

            // Base fills the shown value first, and the check below may then replace it.
            base.FieldSelecting(sender, e);
            if (e.Row != null)
            {
                switch (e.Row.GetType().Name)
                {
                    case "SOInvoice":
                        SOInvoice invoice = (SOInvoice)e.Row;
                        VCPSOInvoice invoiceExt = invoice.GetExtension<VCPSOInvoice>();
                        var paymentMethod = VCPPaymentMethod.PK.Find(_Graph, invoice.PaymentMethodID);

                        // Only the "CCD" payment type is filtered, so other payment types show the
                        // stored value as it is.
                        if (paymentMethod?.PaymentType == "CCD")
                        {
                            // Example: if the stored card is 20 and the allowed list holds 12 and
                            // 15, the field shows 0. The card is hidden from display, but the
                            // record itself is not changed.
                            if (!PMInstanceRecords(_Graph, invoice, invoice.PaymentMethodID, invoiceExt.UsrCCProcessingCenterID, invoice.PMInstanceID).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.ReturnValue)) e.ReturnValue = 0;
                        }
                        break;
                    case "SOQuickPayment":
                        // The quick payment row holds no invoice, so the invoice comes from the
                        // graph cast to SOInvoiceEntry, and on any other graph this cast throws.
                        SOInvoice Doc = ((SOInvoiceEntry)_Graph).SODocument.Current;
                        VCPSOInvoice docExt = Doc.GetExtension<VCPSOInvoice>();
                        SOQuickPayment QP = (SOQuickPayment)e.Row;
                        var quickPaymentMethod = VCPPaymentMethod.PK.Find(_Graph, QP.PaymentMethodID);
                        if (quickPaymentMethod?.PaymentType == "CCD")
                        {
                            if (!PMInstanceRecords(_Graph, Doc, QP.PaymentMethodID, QP.ProcessingCenterID, QP.PMInstanceID).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.ReturnValue)) e.ReturnValue = 0;
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Returns early when nothing is chosen (0) or the chosen card is in the allowed list. In
        /// every other case base verification rejects a card that is not among the records.
        /// </summary>
        public override void FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e)
        {
            // Returning early skips base verification, which would reject values that are not
            // among the selector's records.
            if (e.Row != null)
            {
                switch (e.Row.GetType().Name)
                {
                    case "SOInvoice":
                        SOInvoice invoice = (SOInvoice)e.Row;
                        VCPSOInvoice invoiceExt = invoice.GetExtension<VCPSOInvoice>();

                        // A new value of 0 is accepted, which matches the 0 that FieldSelecting
                        // shows for a hidden card.
                        if (invoice == null || (int?)e.NewValue == 0 || PMInstanceRecords(_Graph, invoice, invoice.PaymentMethodID, invoiceExt.UsrCCProcessingCenterID, invoice.PMInstanceID).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.NewValue)) return;
                        break;
                    case "SOQuickPayment":
                        SOInvoice Doc = ((SOInvoiceEntry)_Graph).SODocument.Current;
                        VCPSOInvoice docExt = Doc.GetExtension<VCPSOInvoice>();
                        SOQuickPayment QP = (SOQuickPayment)e.Row;
                        // When the graph has no current document, this early return does not
                        // happen and base verification decides.
                        if ((Doc != null) && ((QP == null) || ((int?)e.NewValue == 0) || PMInstanceRecords(_Graph, Doc, QP.PaymentMethodID, QP.ProcessingCenterID, QP.PMInstanceID).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.NewValue))) return;
                        break;
                    default:
                        break;
                }
            }
            // Rows of other types reach this line, and so do values that are not in the allowed
            // list.
            base.FieldVerifying(sender, e);
        }

    }


    /// <summary>
    /// Sales order extension that is active only when the do-not-store-card feature is licensed.
    /// </summary>
    public class VCPSOOrderEntryDNSCExt : PXGraphExtension<SOOrderEntry>
    {
        public static bool IsActive()
        {
            try
            {
                // A licensing exception counts as inactive, so in that case the extension stays
                // off.
                return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
            }
            catch
            {

            }
            return false;
        }


        #region Attribute Override

        /// <summary>
        /// Replaces the attributes of the quick payment card field so that its lookup comes from
        /// PMInstanceIdSelector, with the card description shown beside the ID.
        /// </summary>
        [PXDBInt()]
        [PXUIField(DisplayName = "Card/Account No")]
        [DalreLia.GraphExt.VelocITDoNotStoreCard.PMInstanceIdSelector(DescriptionField = typeof(CustomerPaymentMethod.descr))]
        protected virtual void SOQuickPayment_PMInstanceID_CacheAttached(PXCache cache)
        {
        }



        #endregion

        /// <summary>
        /// Makes the same attribute replacement for the order's own card field.
        /// </summary>
        [PXDBInt()]
        [PXUIField(DisplayName = "Card/Account No")]
        [DalreLia.GraphExt.VelocITDoNotStoreCard.PMInstanceIdSelector(DescriptionField = typeof(CustomerPaymentMethod.descr))]
        protected virtual void SOOrder_PMInstanceID_CacheAttached(PXCache cache)
        {
        }


        #region event handlers
        /// <summary>
        /// Wraps the base defaulting handler, which is passed in as BaseObject.
        /// </summary>
        protected void SOQuickPayment_PMInstanceID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e, PXFieldDefaulting BaseObject)
        {
            SOQuickPayment payment = (SOQuickPayment)e.Row;
            SOOrder order = Base.Document.Current;
            // Without a payment row and a current order, neither the rule below nor the base
            // handler runs, so this handler gives no default.
            if (payment != null && order != null)
            {
                // The do-not-store flag is read from the extension on the customer's business
                // account.
                BAccount bAccount = BAccount.PK.Find(Base, order.CustomerID);
                VCPBAccountDNSCExt bAccountExt = bAccount != null ? bAccount.GetExtension<VCPBAccountDNSCExt>() : null;

                if (bAccountExt?.UsrDoNotStoreCreditCard == true)
                {
                    // Leaves the card empty and skips base defaulting, so no saved card is
                    // proposed for a flagged customer.
                    e.NewValue = null;
                    return;
                }
                // Customers who are not flagged get the standard default.
                BaseObject?.Invoke(sender, e);
            }
        }
        #endregion
    }


}
