// Stand-in for the Acumatica host: accounts receivable screens (PX.Objects.AR graphs).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.AR.CCPaymentProcessing;
using PX.Objects.AR.Standalone;
using PX.Objects.CA;
using PX.Objects.CM.Extensions;
using PX.Objects.SO;
using PX.Objects.SO.GraphExtensions.ARPaymentEntryExt;

namespace PX.Objects.AR
{
    // A document keeps the number "<NEW>" until it is first saved.
    internal static class AutoNumber
    {
        static int last;

        // Numbers the unsaved documents of the graph, and the rows of other tables that point to "<NEW>".
        internal static void Assign(PXGraph graph, Type document, string numberField, params (Type Table, string Field)[] references)
        {
            foreach (object row in graph.Caches[document].Cached)
            {
                var number = row.GetType().GetProperty(numberField);
                if ((string)number.GetValue(row) != ARDocType.NewRefNbr)
                    continue;
                // Numbers come from one counter shared by every graph and document type for the
                // life of the process, written with six digits, so the seventh document saved gets
                // 000007. Acumatica instead takes AR document numbers from the numbering sequence
                // set up for the document type.
                string value = Interlocked.Increment(ref last).ToString("000000");
                number.SetValue(row, value);
                foreach (var reference in references)
                    foreach (object child in graph.Caches[reference.Table].Cached)
                    {
                        var field = child.GetType().GetProperty(reference.Field);
                        if ((string)field.GetValue(child) == ARDocType.NewRefNbr)
                            field.SetValue(child, value);
                    }
            }
        }
    }

    public class ARPaymentEntry : PXGraph<ARPaymentEntry, ARPayment>
    {
        public PXSelect<ARPayment> Document;

        public PXSelect<ARAdjust,
            Where<ARAdjust.adjgDocType, Equal<Current<ARPayment.docType>>,
                And<ARAdjust.adjgRefNbr, Equal<Current<ARPayment.refNbr>>>>> Adjustments;

        public PXSetup<ARSetup> arsetup;

        public PXSelect<PaymentMethod, Where<PaymentMethod.paymentMethodID, Equal<Current<ARPayment.paymentMethodID>>>> paymentmethod;

        public PXSelectJoin<CustomerClass,
            InnerJoin<Customer, On<Customer.customerClassID, Equal<CustomerClass.customerClassID>>>,
            Where<Customer.bAccountID, Equal<Current<ARPayment.customerID>>>> customerclass;

        public PXSelect<CCProcessingCenter, Where<CCProcessingCenter.processingCenterID, Equal<Current<ARPayment.processingCenterID>>>> processingCenter;

        public PXSelect<ExternalTransaction,
            Where<ExternalTransaction.docType, Equal<Current<ARPayment.docType>>,
                And<ExternalTransaction.refNbr, Equal<Current<ARPayment.refNbr>>>>,
            OrderBy<Desc<ExternalTransaction.transactionID>>> ExternalTran;

        public PXSelect<CCProcTran,
            Where<CCProcTran.docType, Equal<Current<ARPayment.docType>>,
                And<CCProcTran.refNbr, Equal<Current<ARPayment.refNbr>>>>> ccProcTran;

        public PXAction<ARPayment> release;

        // True while payments are applied automatically (not by the user).
        public bool AutoPaymentApp { get; set; }

        // The card of a payment is the customer's default card when that card is of the payment's method.
        protected virtual void ARPayment_PMInstanceID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e)
        {
            var doc = (ARPayment)e.Row;
            CustomerPaymentMethod card = CustomerPaymentMethod.PK.Find(this, Customer.PK.Find(this, doc?.CustomerID)?.DefPMInstanceID);
            if (card?.IsActive == true && card.PaymentMethodID == doc.PaymentMethodID)
                e.NewValue = card.PMInstanceID;
        }

        [PXButton]
        [PXUIField(DisplayName = "Release")]
        public virtual IEnumerable Release(PXAdapter adapter)
        {
            ARPayment doc = Document.Current;
            if (doc != null && doc.Released != true && doc.Status != ARDocStatus.CCHold && doc.RefNbr != ARDocType.NewRefNbr)
            {
                // This stub only marks the payment released and closed and then saves it.
                // Acumatica's release runs the payment through the AR release process, which posts
                // it to the general ledger.
                doc.Released = true;
                doc.Status = ARDocStatus.Closed;
                Document.Update(doc);
                Actions.PressSave();
            }
            return adapter.Get();
        }

        // A payment of the invoice's balance, applied to the invoice.
        public virtual void CreatePayment(ARInvoice ardoc, CurrencyInfo info, DateTime? paymentDate, string aFinPeriod, bool overrideDesc, string paymentType)
        {
            ARPayment payment = Document.Insert(new ARPayment
            {
                DocType = paymentType ?? ARDocType.Payment,
                CustomerID = ardoc.CustomerID,
                BranchID = ardoc.BranchID,
                PaymentMethodID = ardoc.PaymentMethodID,
                PMInstanceID = ardoc.PMInstanceID,
                CashAccountID = ardoc.CashAccountID,
                CuryOrigDocAmt = ardoc.CuryUnpaidBalance,
                OrigDocAmt = ardoc.CuryUnpaidBalance,
            });
            Adjustments.Insert(new ARAdjust
            {
                AdjgDocType = payment.DocType,
                AdjgRefNbr = payment.RefNbr,
                AdjdDocType = ardoc.DocType,
                AdjdRefNbr = ardoc.RefNbr,
                CuryAdjgAmt = ardoc.CuryUnpaidBalance,
            });
        }

        public OrdersToApplyTab GetOrdersToApplyTabExtension(bool throwIfNotFound)
        {
            var ext = GetExtension<OrdersToApplyTab>();
            if (ext == null && throwIfNotFound)
                throw new PXException("The Orders to Apply tab is not available.");
            return ext;
        }

        public override void Persist()
        {
            AutoNumber.Assign(this, typeof(ARPayment), nameof(ARPayment.RefNbr),
                (typeof(ARAdjust), nameof(ARAdjust.AdjgRefNbr)), (typeof(SOAdjust), nameof(SOAdjust.AdjgRefNbr)));
            base.Persist();
        }
    }

    public class ARInvoiceEntry : PXGraph<ARInvoiceEntry, ARInvoice>
    {
        public PXSelect<ARInvoice> Document;

        public override void Persist()
        {
            AutoNumber.Assign(this, typeof(ARInvoice), nameof(ARInvoice.RefNbr), (typeof(SOInvoice), nameof(SOInvoice.RefNbr)));
            base.Persist();
        }
    }

    public class ARCashSaleEntry : PXGraph<ARCashSaleEntry, ARCashSale>
    {
        public PXSelect<ARCashSale> Document;

        public override void Persist()
        {
            AutoNumber.Assign(this, typeof(ARCashSale), nameof(ARCashSale.RefNbr));
            base.Persist();
        }
    }

    public class CustomerMaint : PXGraph<CustomerMaint, Customer>
    {
        public PXSelect<Customer> CurrentCustomer;

        public PXSelect<CustomerPaymentMethodInfo, Where<CustomerPaymentMethodInfo.bAccountID, Equal<Current<Customer.bAccountID>>>> PaymentMethods;
    }

    public class CustomerPaymentMethodMaint : PXGraph<CustomerPaymentMethodMaint, CustomerPaymentMethod>
    {
        public PXSelect<CustomerPaymentMethod> CustomerPaymentMethod;

        public PXSelect<CustomerPaymentMethod,
            Where<CustomerPaymentMethod.pMInstanceID, Equal<Current<CustomerPaymentMethod.pMInstanceID>>>> CurrentCPM;

        public PXSelect<CustomerPaymentMethodDetail,
            Where<CustomerPaymentMethodDetail.pMInstanceID, Equal<Current<CustomerPaymentMethod.pMInstanceID>>>> Details;

        static int unsaved;
        readonly Dictionary<object, int?> numbers = new Dictionary<object, int?>();

        // Until it is saved, a new card has a negative number, which its settings share.
        protected virtual void CustomerPaymentMethod_RowInserted(PXCache sender, PXRowInsertedEventArgs e)
        {
            var row = (PX.Objects.AR.CustomerPaymentMethod)e.Row;
            if (row.PMInstanceID == null)
                row.PMInstanceID = Interlocked.Decrement(ref unsaved);
            AddDetails(row);
        }

        protected virtual void CustomerPaymentMethod_RowUpdated(PXCache sender, PXRowUpdatedEventArgs e)
            => AddDetails((PX.Objects.AR.CustomerPaymentMethod)e.Row);

        protected virtual void CustomerPaymentMethod_PaymentMethodID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e)
            => AddDetails((PX.Objects.AR.CustomerPaymentMethod)e.Row);

        // A card of a payment method has the settings "CCPID" (payment profile id) and "TOKEN".
        void AddDetails(PX.Objects.AR.CustomerPaymentMethod row)
        {
            if (string.IsNullOrEmpty(row?.PaymentMethodID))
                return;
            foreach (string detailID in new[] { "CCPID", "TOKEN" })
                if (!Details.Cache.Cached.RowCast<CustomerPaymentMethodDetail>().Any(d => d.PMInstanceID == row.PMInstanceID && d.DetailID == detailID))
                    Details.Insert(new CustomerPaymentMethodDetail { PMInstanceID = row.PMInstanceID, PaymentMethodID = row.PaymentMethodID, DetailID = detailID });
        }

        protected virtual void CustomerPaymentMethod_RowPersisting(PXCache sender, PXRowPersistingEventArgs e)
        {
            var row = (PX.Objects.AR.CustomerPaymentMethod)e.Row;
            if (row.CreatedDateTime == null)
                row.CreatedDateTime = DateTime.Now;
            numbers[row] = row.PMInstanceID;
        }

        // The settings of a new card take its number; the customer profile id is kept per center.
        protected virtual void CustomerPaymentMethod_RowPersisted(PXCache sender, PXRowPersistedEventArgs e)
        {
            var row = (PX.Objects.AR.CustomerPaymentMethod)e.Row;
            if (numbers.TryGetValue(row, out int? old) && old < 0)
                foreach (CustomerPaymentMethodDetail detail in Details.Cache.Cached)
                    if (detail.PMInstanceID == old)
                        Details.Cache.SetValue<CustomerPaymentMethodDetail.pMInstanceID>(detail, row.PMInstanceID);
            numbers.Remove(row);
            if (string.IsNullOrEmpty(row.CustomerCCPID) || string.IsNullOrEmpty(row.CCProcessingCenterID))
                return;
            var known = PXSelect<CustomerProcessingCenterID,
                Where<CustomerProcessingCenterID.bAccountID, Equal<Required<CustomerProcessingCenterID.bAccountID>>,
                    And<CustomerProcessingCenterID.cCProcessingCenterID, Equal<Required<CustomerProcessingCenterID.cCProcessingCenterID>>,
                    And<CustomerProcessingCenterID.customerCCPID, Equal<Required<CustomerProcessingCenterID.customerCCPID>>>>>>
                .Select(this, row.BAccountID, row.CCProcessingCenterID, row.CustomerCCPID);
            if (known.Count == 0)
                Caches[typeof(CustomerProcessingCenterID)].Insert(new CustomerProcessingCenterID
                {
                    BAccountID = row.BAccountID,
                    CCProcessingCenterID = row.CCProcessingCenterID,
                    CustomerCCPID = row.CustomerCCPID,
                });
        }

        public override void Persist()
        {
            // The second pass stores what saving the cards changed in the other tables.
            base.Persist();
            base.Persist();
        }

        // The hosted forms of the processing center for a new card and for the current one.
        public class PaymentProfileHostedForm : PXGraphExtension<CustomerPaymentMethodMaint>
        {
            public PXAction<PX.Objects.AR.CustomerPaymentMethod> createCCPaymentMethodHF;
            public PXAction<PX.Objects.AR.CustomerPaymentMethod> manageCCPaymentMethodHF;

            [PXButton]
            [PXUIField(DisplayName = "Create New")]
            public virtual IEnumerable CreateCCPaymentMethodHF(PXAdapter adapter)
            {
                var cpm = Base.CustomerPaymentMethod.Current;
                var form = CCProcessors.Create<ICCHostedFormProcessor>(Base, cpm?.CCProcessingCenterID);
                form?.GetDataForCreateForm(CCProcessors.CustomerDataOf(Base, cpm));
                return adapter.Get();
            }

            [PXButton]
            [PXUIField(DisplayName = "Edit")]
            public virtual IEnumerable ManageCCPaymentMethodHF(PXAdapter adapter)
            {
                var cpm = Base.CustomerPaymentMethod.Current;
                var form = CCProcessors.Create<ICCHostedFormProcessor>(Base, cpm?.CCProcessingCenterID);
                form?.GetDataForManageForm(CCProcessors.CustomerDataOf(Base, cpm), CCProcessors.CardDataOf(Base, cpm));
                return adapter.Get();
            }
        }
    }
}
