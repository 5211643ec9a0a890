// Stand-in for the Acumatica host: sales orders and SO invoices, and their Create Payment dialog (PX.Objects.SO).
using System;
using System.Collections;
using PX.Data;
using PX.Data.BQL;
using PX.Objects.AR;
using PX.Objects.AR.GraphExtensions;

namespace PX.Objects.SO
{
    public class SOOrder : IBqlTable
    {
        [PXDBString(2, IsKey = true)]
        public virtual string OrderType { get; set; }
        public abstract class orderType : BqlString.Field<orderType> { }

        [PXDBString(15, IsKey = true)]
        [PXDefault(ARDocType.NewRefNbr)]
        public virtual string OrderNbr { get; set; }
        public abstract class orderNbr : BqlString.Field<orderNbr> { }

        [PXDBInt]
        public virtual int? CustomerID { get; set; }
        public abstract class customerID : BqlInt.Field<customerID> { }

        [PXDBInt]
        public virtual int? BranchID { get; set; }
        public abstract class branchID : BqlInt.Field<branchID> { }

        [PXDBString(10)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBInt]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBInt]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }

        [PXDBInt]
        public virtual int? DefaultSiteID { get; set; }
        public abstract class defaultSiteID : BqlInt.Field<defaultSiteID> { }

        [PXDBDecimal]
        public virtual decimal? CuryUnpaidBalance { get; set; }
        public abstract class curyUnpaidBalance : BqlDecimal.Field<curyUnpaidBalance> { }
    }

    // The sales part of an AR invoice, keyed like it; its payment settings are the invoice's (BqlTable).
    public class SOInvoice : IBqlTable
    {
        [PXDBString(3, IsKey = true)]
        public virtual string DocType { get; set; }
        public abstract class docType : BqlString.Field<docType> { }

        [PXDBString(15, IsKey = true)]
        public virtual string RefNbr { get; set; }
        public abstract class refNbr : BqlString.Field<refNbr> { }

        [PXDBInt]
        public virtual int? CustomerID { get; set; }
        public abstract class customerID : BqlInt.Field<customerID> { }

        [PXDBString(10, BqlTable = typeof(ARInvoice))]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBInt(BqlTable = typeof(ARInvoice))]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBInt(BqlTable = typeof(ARInvoice))]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }
    }

    // A payment (adjg) applied to a sales order (adjd).
    public class SOAdjust : IBqlTable
    {
        [PXDBString(3, IsKey = true)]
        public virtual string AdjgDocType { get; set; }
        public abstract class adjgDocType : BqlString.Field<adjgDocType> { }

        [PXDBString(15, IsKey = true)]
        public virtual string AdjgRefNbr { get; set; }
        public abstract class adjgRefNbr : BqlString.Field<adjgRefNbr> { }

        [PXDBString(2, IsKey = true)]
        public virtual string AdjdOrderType { get; set; }
        public abstract class adjdOrderType : BqlString.Field<adjdOrderType> { }

        [PXDBString(15, IsKey = true)]
        public virtual string AdjdOrderNbr { get; set; }
        public abstract class adjdOrderNbr : BqlString.Field<adjdOrderNbr> { }

        [PXDBDecimal]
        public virtual decimal? CuryAdjgAmt { get; set; }
        public abstract class curyAdjgAmt : BqlDecimal.Field<curyAdjgAmt> { }
    }

    // The Create Payment dialog of orders and invoices.
    public class SOQuickPayment : IBqlTable
    {
        [PXDBString(10)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBString(10)]
        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : BqlString.Field<processingCenterID> { }

        [PXDBInt]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBInt]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? NewCard { get; set; }
        public abstract class newCard : BqlBool.Field<newCard> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsRefund { get; set; }
        public abstract class isRefund : BqlBool.Field<isRefund> { }
    }

    public class SOOrderEntry : PXGraph<SOOrderEntry, SOOrder>
    {
        public PXSelect<SOOrder> Document;

        public override void Persist()
        {
            // The number is assigned here in Persist through a helper, whereas Acumatica numbers
            // an order from its order type's numbering sequence through an AutoNumber attribute on
            // OrderNbr.
            AutoNumber.Assign(this, typeof(SOOrder), nameof(SOOrder.OrderNbr));
            base.Persist();
        }
    }

    // An AR invoice with its sales part.
    public class SOInvoiceEntry : ARInvoiceEntry
    {
        public PXSelect<SOInvoice,
            Where<SOInvoice.docType, Equal<Current<ARInvoice.docType>>,
                And<SOInvoice.refNbr, Equal<Current<ARInvoice.refNbr>>>>> SODocument;

        // A new card defaults the cash account again.
        protected virtual void SOInvoice_PMInstanceID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e)
            => sender.SetDefaultExt<SOInvoice.cashAccountID>(e.Row);
    }

    // The Create Payment dialog: a payment of the document with the dialog's method, card and cash account.
    internal static class QuickPayments
    {
        // The document's method, card and cash account, set through the dialog's cache with their field events.
        internal static void Default(PXCache cache, SOQuickPayment payment, string paymentMethodID, int? pmInstanceID, int? cashAccountID)
        {
            cache.SetValueExt<SOQuickPayment.paymentMethodID>(payment, paymentMethodID);
            cache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, pmInstanceID);
            cache.SetValueExt<SOQuickPayment.cashAccountID>(payment, cashAccountID);
        }

        internal static ARPaymentEntry Create(string paymentType, decimal? amount, Action<ARPayment> fill)
        {
            var entry = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment payment = entry.Document.Insert(new ARPayment { DocType = paymentType });
            payment.CuryOrigDocAmt = payment.OrigDocAmt = amount;
            fill(payment);
            entry.Document.Current = entry.Document.Update(payment);
            return entry;
        }

        internal static void Fill(ARPayment payment, SOQuickPayment quickPayment, int? customerID, int? branchID)
        {
            payment.CustomerID = customerID;
            payment.BranchID = branchID;
            payment.PaymentMethodID = quickPayment.PaymentMethodID;
            payment.ProcessingCenterID = quickPayment.ProcessingCenterID;
            payment.PMInstanceID = quickPayment.PMInstanceID;
            payment.CashAccountID = quickPayment.CashAccountID;
        }

        internal static void Press(PXAction action)
        {
            if (!action.GetEnabled())
                throw new PXActionDisabledException("The action is disabled.");
            action.Press();
        }

        // Authorizes the new payment through the card actions of its graph.
        internal static void Authorize(ARPaymentEntry entry, Action<PXAction, bool> press)
        {
            entry.Actions.PressSave();
            press(entry.GetExtension<ARPaymentEntryPaymentTransaction>().authorizeCCPayment, false);
        }
    }
}

namespace PX.Objects.SO.GraphExtensions.SOOrderEntryExt
{
    public class CreatePaymentExt : PXGraphExtension<SOOrderEntry>
    {
        public PXSelect<SOQuickPayment> QuickPayment;
        public PXAction<SOOrder> createPaymentAuthorize;
        public PXAction<SOOrder> createPaymentRefund;

        [PXButton]
        [PXUIField(DisplayName = "Create and Authorize")]
        public virtual IEnumerable CreatePaymentAuthorize(PXAdapter adapter)
        {
            ARPaymentEntry entry = CreatePayment(QuickPayment.Current, Base.Document.Current, ARDocType.Payment);
            QuickPayments.Authorize(entry, PressButtonIfEnabled);
            return adapter.Get();
        }

        // Saves the refund of the dialog and opens it on the Payments screen.
        [PXButton]
        [PXUIField(DisplayName = "Create Refund")]
        public virtual IEnumerable CreatePaymentRefund(PXAdapter adapter)
        {
            ARPaymentEntry entry = CreatePayment(QuickPayment.Current, Base.Document.Current, ARDocType.Refund);
            entry.Actions.PressSave();
            throw new PXPopupRedirectException(entry, "Refund", true);
        }

        // A new dialog row takes the order's values.
        protected virtual void SOQuickPayment_RowInserted(PXCache sender, PXRowInsertedEventArgs e)
        {
            if (Base.Document.Current != null)
                SetDefaultValues((SOQuickPayment)e.Row, Base.Document.Current);
        }

        public virtual void SetDefaultValues(SOQuickPayment payment, SOOrder document)
            => QuickPayments.Default(QuickPayment.Cache, payment, document.PaymentMethodID, document.PMInstanceID, document.CashAccountID);

        /// <summary>
        /// The flag is ignored in this stub, and a disabled action throws; Acumatica's version uses
        /// the flag to let redirect exceptions from the pressed action pass quietly.
        /// </summary>
        public virtual void PressButtonIfEnabled(PXAction action, bool suppressRedirectExc) => QuickPayments.Press(action);

        // The payment is applied to the order.
        public virtual ARPaymentEntry CreatePayment(SOQuickPayment quickPayment, SOOrder document, string paymentType)
        {
            // The amount is always the order's unpaid balance here, because this stub's dialog row
            // has no amount field; Acumatica's dialog has its own amount that the user can change.
            ARPaymentEntry entry = QuickPayments.Create(paymentType, document.CuryUnpaidBalance, p => FillARPayment(p, quickPayment, document));
            ARPayment payment = entry.Document.Current;
            entry.GetOrdersToApplyTabExtension(true).SOAdjustments.Insert(new SOAdjust
            {
                AdjgDocType = payment.DocType,
                AdjgRefNbr = payment.RefNbr,
                AdjdOrderType = document.OrderType,
                AdjdOrderNbr = document.OrderNbr,
                CuryAdjgAmt = payment.CuryOrigDocAmt,
            });
            return entry;
        }

        public virtual void FillARPayment(ARPayment arpayment, SOQuickPayment quickPayment, SOOrder document)
            => QuickPayments.Fill(arpayment, quickPayment, document.CustomerID, document.BranchID);
    }
}

namespace PX.Objects.SO.GraphExtensions.SOInvoiceEntryExt
{
    public class CreatePaymentExt : PXGraphExtension<SOInvoiceEntry>
    {
        public PXSelect<SOQuickPayment> QuickPayment;
        public PXAction<ARInvoice> createPaymentAuthorize;

        [PXButton]
        [PXUIField(DisplayName = "Create and Authorize")]
        public virtual IEnumerable CreatePaymentAuthorize(PXAdapter adapter)
        {
            ARPaymentEntry entry = CreatePayment(QuickPayment.Current, Base.Document.Current, ARDocType.Payment);
            QuickPayments.Authorize(entry, PressButtonIfEnabled);
            return adapter.Get();
        }

        // A new dialog row takes the invoice's values.
        protected virtual void SOQuickPayment_RowInserted(PXCache sender, PXRowInsertedEventArgs e)
        {
            if (Base.Document.Current != null)
                SetDefaultValues((SOQuickPayment)e.Row, Base.Document.Current);
        }

        public virtual void SetDefaultValues(SOQuickPayment payment, ARInvoice document)
            => QuickPayments.Default(QuickPayment.Cache, payment, document.PaymentMethodID, document.PMInstanceID, document.CashAccountID);

        /// <summary>
        /// As in the order extension, the flag is ignored here and a disabled action throws.
        /// </summary>
        public virtual void PressButtonIfEnabled(PXAction action, bool suppressRedirectExc) => QuickPayments.Press(action);

        // The payment is applied to the invoice.
        public virtual ARPaymentEntry CreatePayment(SOQuickPayment quickPayment, ARInvoice document, string paymentType)
        {
            // The amount is the invoice's unpaid balance, because this stub's dialog row has no
            // amount field of its own.
            ARPaymentEntry entry = QuickPayments.Create(paymentType, document.CuryUnpaidBalance, p => FillARPayment(p, quickPayment, document));
            ARPayment payment = entry.Document.Current;
            entry.Adjustments.Insert(new ARAdjust
            {
                AdjgDocType = payment.DocType,
                AdjgRefNbr = payment.RefNbr,
                AdjdDocType = document.DocType,
                AdjdRefNbr = document.RefNbr,
                CuryAdjgAmt = payment.CuryOrigDocAmt,
            });
            return entry;
        }

        public virtual void FillARPayment(ARPayment arpayment, SOQuickPayment quickPayment, ARInvoice document)
            => QuickPayments.Fill(arpayment, quickPayment, document.CustomerID, document.BranchID);
    }
}
