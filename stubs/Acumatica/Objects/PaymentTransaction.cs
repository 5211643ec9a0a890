// Stand-in for the Acumatica host: card transactions of payments (authorize, capture, refund, void) and what follows them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Data.BQL;
using PX.Objects.AR.CCPaymentProcessing;
using PX.Objects.AR.CCPaymentProcessing.Common;
using PX.Objects.Extensions.PaymentTransaction;

namespace PX.Objects.Extensions.PaymentTransaction
{
    // The payment document as the transaction extensions see it.
    public class Payment : IBqlTable
    {
        [PXDBString(50)]
        public virtual string RefTranExtNbr { get; set; }
        public abstract class refTranExtNbr : BqlString.Field<refTranExtNbr> { }

        [PXDBBool]
        public virtual bool? Released { get; set; }
        public abstract class released : BqlBool.Field<released> { }
    }

    // Runs after a card transaction of a document; the host saves what it changed.
    public abstract class AfterProcessingManager
    {
        public virtual void RunAuthorizeActions(IBqlTable table, bool success) { }
        public virtual void RunCaptureActions(IBqlTable table, bool success) { }
        public virtual void RunPriorAuthorizedCaptureActions(IBqlTable table, bool success) { }
        public virtual void RunCaptureOnlyActions(IBqlTable table, bool success) { }
    }

    public static class PaymentTranExtConstants
    {
        // The card field value that asks for a new card on the payment.
        public const int NewPaymentProfile = -1;
    }
}

namespace PX.Objects.AR
{
    // Works on the payment in a graph of its own (Graph); the document is released afterwards when ReleaseDoc is set.
    public class ARPaymentAfterProcessingManager : AfterProcessingManager
    {
        public ARPaymentEntry Graph { get; set; }
        public bool ReleaseDoc { get; set; }
        public bool RaisedVoidForReAuthorization { get; set; }
        public bool NeedSyncContext { get; set; }

        public override void RunAuthorizeActions(IBqlTable table, bool success) => Load(table);
        public override void RunCaptureActions(IBqlTable table, bool success) => Load(table);
        public override void RunPriorAuthorizedCaptureActions(IBqlTable table, bool success) => Load(table);
        public override void RunCaptureOnlyActions(IBqlTable table, bool success) => Load(table);

        void Load(IBqlTable table)
        {
            var doc = (ARPayment)table;
            Graph = Graph ?? PXGraph.CreateInstance<ARPaymentEntry>();
            Graph.Document.Current = ARPayment.PK.Find(Graph, doc.DocType, doc.RefNbr) ?? doc;
        }

        internal void Complete(bool captured)
        {
            if (Graph == null)
                return;
            Graph.Actions.PressSave();
            if (ReleaseDoc && captured && Graph.release.GetEnabled())
                Graph.release.Press();
        }
    }
}

namespace PX.Objects.AR.GraphExtensions
{
    using Payment = PX.Objects.Extensions.PaymentTransaction.Payment;

    // The card actions of the Payments screen; each sends one transaction to the plug-in of the payment's processing center.
    public class ARPaymentEntryPaymentTransaction : PXGraphExtension<ARPaymentEntry>
    {
        public PXSelect<Payment> PaymentDoc;

        public PXAction<ARPayment> authorizeCCPayment;
        public PXAction<ARPayment> captureCCPayment;
        public PXAction<ARPayment> captureOnlyCCPayment;
        public PXAction<ARPayment> creditCCPayment;
        public PXAction<ARPayment> voidCCPayment;
        public PXAction<ARPayment> recordCCPayment;
        public PXAction<ARPayment> validateCCPayment;
        public PXAction<ARPayment> payCCPaymentHF;

        public bool RaisedVoidForReAuthorization { get; set; }

        [PXButton]
        [PXUIField(DisplayName = "Authorize")]
        public virtual IEnumerable AuthorizeCCPayment(PXAdapter adapter)
        {
            Process(CCTranType.AuthorizeOnly, null);
            return adapter.Get();
        }

        [PXButton]
        [PXUIField(DisplayName = "Capture")]
        public virtual IEnumerable CaptureCCPayment(PXAdapter adapter)
        {
            CCProcTran authorization = LastApproved(Base.Document.Current, "AUT");
            Process(authorization == null ? CCTranType.AuthorizeAndCapture : CCTranType.PriorAuthorizedCapture, authorization?.PCTranNumber);
            return adapter.Get();
        }

        [PXButton]
        [PXUIField(DisplayName = "Capture Only")]
        public virtual IEnumerable CaptureOnlyCCPayment(PXAdapter adapter)
        {
            Process(CCTranType.CaptureOnly, null);
            return adapter.Get();
        }

        // Refunds the original card transaction (RefTranExtNbr), or the card without one.
        [PXButton]
        [PXUIField(DisplayName = "Refund")]
        public virtual IEnumerable CreditCCPayment(PXAdapter adapter)
        {
            Process(CCTranType.Credit, Base.Document.Current?.RefTranExtNbr);
            return adapter.Get();
        }

        [PXButton]
        [PXUIField(DisplayName = "Void")]
        public virtual IEnumerable VoidCCPayment(PXAdapter adapter)
        {
            CCProcTran last = LastApproved(Base.Document.Current, null);
            Process(CCTranType.Void, last?.PCTranNumber);
            return adapter.Get();
        }

        // Records a capture made outside (its number in ExtRefNbr) without calling the gateway.
        [PXButton]
        [PXUIField(DisplayName = "Record")]
        public virtual IEnumerable RecordCCPayment(PXAdapter adapter)
        {
            ARPayment doc = Saved();
            var tran = new TranRecordData
            {
                ExternalTranId = doc.ExtRefNbr,
                ProcessingCenterId = doc.ProcessingCenterID,
                Amount = doc.CuryOrigDocAmt,
                TranStatus = "APR",
            };
            PXGraph.CreateInstance<CCPaymentProcessingGraph>().Record(doc, tran, "AAC", null);
            Apply(doc, CCTranType.AuthorizeAndCapture, true);
            return adapter.Get();
        }

        // Reads the status of the last transaction back from the gateway.
        [PXButton]
        [PXUIField(DisplayName = "Validate")]
        public virtual IEnumerable ValidateCCPayment(PXAdapter adapter)
        {
            ARPayment doc = Base.Document.Current;
            CCProcTran last = LastApproved(doc, null);
            TransactionData data = last == null ? null : new PX.Objects.AR.CCPaymentProcessing.CCPaymentProcessing(Base).GetTransactionById(last.PCTranNumber, last.ProcessingCenterID);
            if (data != null && data.TranStatus != CCTranStatus.Approved)
                PXDatabase.Update<CCProcTran>(
                    new PXDataFieldAssign<CCProcTran.tranStatus>(data.TranStatus == CCTranStatus.Declined ? "DEC" : "ERR"),
                    new PXDataFieldRestrict<CCProcTran.tranNbr>(last.TranNbr));
            return adapter.Get();
        }

        // Opens the processing center's hosted payment form (PaymentForm) for the payment. Until the form's answer is
        // read, the transaction is recorded without a status, under the form's TranUID.
        [PXButton]
        [PXUIField(DisplayName = "Pay with Hosted Form")]
        public virtual IEnumerable PayCCPaymentHF(PXAdapter adapter)
        {
            ARPayment doc = Saved();
            ProcessingInput input = Input(doc, CCTranType.AuthorizeAndCapture, null);
            PaymentForm = CCProcessors.Create<ICCHostedPaymentFormProcessor>(Base, doc.ProcessingCenterID).GetDataForPaymentForm(input);
            var tran = new TranRecordData { TransactionDate = DateTime.Now, ProcessingCenterId = doc.ProcessingCenterID, Amount = input.Amount };
            PXGraph.CreateInstance<CCPaymentProcessingGraph>().Record(doc, tran, "AAC", input.TranUID);
            return adapter.Get();
        }

        public HostedFormData PaymentForm { get; private set; }

        public virtual AfterProcessingManager GetAfterProcessingManager()
            => new ARPaymentAfterProcessingManager { RaisedVoidForReAuthorization = RaisedVoidForReAuthorization };

        public Payment GetPaymentDoc(ARPayment doc)
        {
            var payment = new Payment { RefTranExtNbr = doc.RefTranExtNbr, Released = doc.Released };
            PaymentDoc.Current = payment;
            return payment;
        }

        // A customer class that forces saving keeps the card of a transaction that has a payment profile.
        public void CheckSaveCardOption(TransactionData tran)
        {
            ARPayment doc = Base.Document.Current;
            if (doc != null && !string.IsNullOrEmpty(tran?.PaymentId) && Base.customerclass.Current?.SavePaymentProfiles == "F")
                doc.SaveCard = true;
        }

        // The stored card with the transaction's payment profile; a new one when the payment saves the card.
        public int? CreateProfileIfNeeded(TransactionData tran)
        {
            ARPayment doc = Base.Document.Current;
            if (doc == null || string.IsNullOrEmpty(tran?.PaymentId))
                return doc?.PMInstanceID;
            var known = PXSelectJoin<CustomerPaymentMethod,
                InnerJoin<CustomerPaymentMethodDetail, On<CustomerPaymentMethodDetail.pMInstanceID, Equal<CustomerPaymentMethod.pMInstanceID>>>,
                Where<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
                    And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                    And<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>,
                    And<CustomerPaymentMethodDetail.value, Equal<Required<CustomerPaymentMethodDetail.value>>>>>>>
                .Select(Base, doc.CustomerID, doc.ProcessingCenterID, "CCPID", tran.PaymentId).RowCast<CustomerPaymentMethod>().FirstOrDefault();
            if (known != null)
                return known.PMInstanceID;
            if (doc.SaveCard != true)
                return doc.PMInstanceID;
            var maint = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            CustomerPaymentMethod card = maint.CustomerPaymentMethod.Insert(new CustomerPaymentMethod
            {
                BAccountID = doc.CustomerID,
                PaymentMethodID = doc.PaymentMethodID,
                CCProcessingCenterID = doc.ProcessingCenterID,
                CustomerCCPID = tran.CustomerId,
                CashAccountID = doc.CashAccountID,
                Descr = tran.CardType + " " + tran.AccountNumber,
            });
            foreach (CustomerPaymentMethodDetail detail in maint.Details.Cache.Cached)
                if (detail.DetailID == "CCPID" && detail.PMInstanceID == card.PMInstanceID)
                    detail.Value = tran.PaymentId;
            maint.Actions.PressSave();
            return card.PMInstanceID;
        }

        ARPayment Saved()
        {
            ARPayment doc = Base.Document.Current ?? throw new PXException("No payment is selected.");
            if (doc.RefNbr == ARDocType.NewRefNbr)
                Base.Actions.PressSave();
            return doc;
        }

        CCProcTran LastApproved(ARPayment doc, string tranType)
            => PXSelect<CCProcTran,
                Where<CCProcTran.docType, Equal<Required<CCProcTran.docType>>,
                    And<CCProcTran.refNbr, Equal<Required<CCProcTran.refNbr>>,
                    And<CCProcTran.tranStatus, Equal<Required<CCProcTran.tranStatus>>>>>,
                OrderBy<Desc<CCProcTran.tranNbr>>>
                .Select(Base, doc?.DocType, doc?.RefNbr, "APR").RowCast<CCProcTran>()
                .FirstOrDefault(t => tranType == null ? t.TranType != "VDG" : t.TranType == tranType);

        // What the plug-in is given for a transaction of the payment, with a new TranUID.
        ProcessingInput Input(ARPayment doc, CCTranType type, string origTranID)
        {
            CustomerPaymentMethod card = CustomerPaymentMethod.PK.Find(Base, doc.PMInstanceID);
            // The currency is fixed to USD in this stub, whereas the Acumatica payment transaction
            // extension takes it from the payment document.
            return new ProcessingInput
            {
                TranType = type,
                Amount = doc.CuryOrigDocAmt ?? 0m,
                CuryID = "USD",
                TranUID = Guid.NewGuid(),
                OrigTranID = origTranID,
                CardData = CCProcessors.CardDataOf(Base, card),
                CustomerData = CCProcessors.CustomerDataOf(Base, card ?? new CustomerPaymentMethod { BAccountID = doc.CustomerID }),
                DocumentData = new DocumentData { DocType = doc.DocType, DocRefNbr = doc.RefNbr, DocumentDetails = new List<DocumentDetailData>() },
            };
        }

        // One gateway call: recorded, the document marked, then the after-processing manager; a failure ends in an error.
        void Process(CCTranType type, string origTranID)
        {
            ARPayment doc = Saved();
            ProcessingInput input = Input(doc, type, origTranID);
            ProcessingResult result;
            CCTranStatus status;
            try
            {
                // The gateway is called synchronously within the action here, whereas Acumatica
                // runs card transactions of the Payments screen as a long operation.
                result = CCProcessors.Create<ICCTransactionProcessor>(Base, doc.ProcessingCenterID).DoTransaction(input);
                status = CCProcessors.Create<ICCTranStatusGetter>(Base, doc.ProcessingCenterID).GetTranStatus(result);
            }
            catch (Exception e)
            {
                result = new ProcessingResult { ResponseCode = "E", ResponseText = e.Message };
                status = CCTranStatus.Error;
            }
            bool success = status == CCTranStatus.Approved;
            var tran = new TranRecordData
            {
                TransactionDate = DateTime.Now,
                ExternalTranId = result.TransactionNumber,
                ProcessingCenterId = doc.ProcessingCenterID,
                AuthCode = result.AuthorizationNbr,
                ResponseText = result.ResponseText,
                Amount = input.Amount,
                TranStatus = success ? "APR" : status == CCTranStatus.Declined ? "DEC" : "ERR",
            };
            string tranType = type == CCTranType.AuthorizeOnly ? "AUT" : type == CCTranType.CaptureOnly ? "CAP"
                : type == CCTranType.PriorAuthorizedCapture ? "PAC" : type == CCTranType.Credit ? "CDT"
                : type == CCTranType.Void ? "VDG" : "AAC";
            PXGraph.CreateInstance<CCPaymentProcessingGraph>().Record(doc, tran, tranType, input.TranUID);
            if (success && type == CCTranType.Void)
                PXDatabase.Update<ExternalTransaction>(
                    new PXDataFieldAssign<ExternalTransaction.active>(false),
                    new PXDataFieldRestrict<ExternalTransaction.docType>(doc.DocType),
                    new PXDataFieldRestrict<ExternalTransaction.refNbr>(doc.RefNbr));
            Apply(doc, type, success);
            if (!success)
                throw new PXException(result.ResponseText ?? "The card transaction failed.");
        }

        void Apply(ARPayment doc, CCTranType type, bool success)
        {
            bool capture = type == CCTranType.AuthorizeAndCapture || type == CCTranType.PriorAuthorizedCapture || type == CCTranType.CaptureOnly;
            doc.IsCCPayment = true;
            if (type == CCTranType.AuthorizeOnly)
                doc.IsCCAuthorized = success;
            if (capture)
            {
                doc.IsCCCaptured = success;
                doc.IsCCCaptureFailed = !success;
            }
            if (type == CCTranType.Credit)
                doc.IsCCRefunded = success;
            if (type == CCTranType.Void && success)
                doc.IsCCAuthorized = doc.IsCCCaptured = false;
            if (success && (capture || type == CCTranType.Credit))
                doc.Status = ARDocStatus.Balanced;
            Base.Document.Update(doc);
            Base.Actions.PressSave();

            AfterProcessingManager manager = GetAfterProcessingManager();
            if (type == CCTranType.AuthorizeOnly)
                manager?.RunAuthorizeActions(doc, success);
            else if (type == CCTranType.AuthorizeAndCapture)
                manager?.RunCaptureActions(doc, success);
            else if (type == CCTranType.PriorAuthorizedCapture)
                manager?.RunPriorAuthorizedCaptureActions(doc, success);
            else if (type == CCTranType.CaptureOnly)
                manager?.RunCaptureOnlyActions(doc, success);
            (manager as ARPaymentAfterProcessingManager)?.Complete(capture && success);
            Base.Document.Current = ARPayment.PK.Find(Base, doc.DocType, doc.RefNbr) ?? doc;
        }
    }
}

namespace PX.Objects.SO.GraphExtensions.ARPaymentEntryExt
{
    // The sales orders a payment is applied to.
    public class OrdersToApplyTab : PXGraphExtension<PX.Objects.AR.ARPaymentEntry>
    {
        public PXSelect<SOAdjust,
            Where<SOAdjust.adjgDocType, Equal<Current<PX.Objects.AR.ARPayment.docType>>,
                And<SOAdjust.adjgRefNbr, Equal<Current<PX.Objects.AR.ARPayment.refNbr>>>>> SOAdjustments;
    }
}
