// Stand-in for the Acumatica host: card processing of AR documents, routed to the processing center's plug-in.
using System;
using System.Collections.Generic;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.AR.CCPaymentProcessing.Common;
using PX.Objects.AR.CCPaymentProcessing.Interfaces;
using PX.Objects.CA;

namespace PX.Objects.AR.CCPaymentProcessing
{
    // The plug-in of a processing center: the class named by ProcessingTypeName, given the center's settings.
    internal static class CCProcessors
    {
        internal static ICCProcessingPlugin Plugin(string typeName)
            => TryPlugin(typeName) ?? throw new PXException("The processing plug-in " + typeName + " is not found.");

        internal static ICCProcessingPlugin TryPlugin(string typeName)
        {
            Type type = string.IsNullOrEmpty(typeName) ? null : AppDomain.CurrentDomain.GetAssemblies()
                .Where(a => !a.IsDynamic).Select(a => a.GetType(typeName, false)).FirstOrDefault(t => t != null);
            return type != null && typeof(ICCProcessingPlugin).IsAssignableFrom(type) ? (ICCProcessingPlugin)Activator.CreateInstance(type) : null;
        }

        internal static List<SettingsValue> Settings(PXGraph graph, string processingCenterID)
            => PXSelect<CCProcessingCenterDetail, Where<CCProcessingCenterDetail.processingCenterID, Equal<Required<CCProcessingCenterDetail.processingCenterID>>>>
                .Select(graph, processingCenterID).RowCast<CCProcessingCenterDetail>()
                .Select(d => new SettingsValue { DetailID = d.DetailID, Value = d.Value }).ToList();

        internal static T Create<T>(PXGraph graph, string processingCenterID) where T : class
        {
            CCProcessingCenter center = PXSelect<CCProcessingCenter, Where<CCProcessingCenter.processingCenterID, Equal<Required<CCProcessingCenter.processingCenterID>>>>
                .Select(graph, processingCenterID);
            if (center == null)
                throw new PXException("The processing center " + processingCenterID + " is not found.");
            return Plugin(center.ProcessingTypeName).CreateProcessor<T>(Settings(graph, processingCenterID));
        }

        internal static CustomerData CustomerDataOf(PXGraph graph, CustomerPaymentMethod cpm)
        {
            Customer customer = Customer.PK.Find(graph, cpm?.BAccountID);
            CR.Contact contact = CR.Contact.PK.Find(graph, customer?.DefContactID);
            return new CustomerData
            {
                CustomerProfileID = cpm?.CustomerCCPID,
                CustomerCD = customer?.AcctCD,
                CustomerName = customer?.AcctName,
                Email = contact?.EMail,
            };
        }

        // The stored card: "CCPID" holds its payment profile id.
        internal static CreditCardData CardDataOf(PXGraph graph, CustomerPaymentMethod cpm)
        {
            CustomerPaymentMethodDetail ccpid = CustomerPaymentMethodDetail.PK.Find(graph, cpm?.PMInstanceID, cpm?.PaymentMethodID, "CCPID");
            return new CreditCardData { PaymentProfileID = ccpid?.Value, CardExpirationDate = cpm?.ExpirationDate };
        }
    }

    public class CCPaymentProcessing
    {
        readonly PXGraph graph;

        public CCPaymentProcessing(PXGraph graph)
        {
            this.graph = graph;
        }

        public TransactionData GetTransactionById(string tranId, string processingCenterID)
            => CCProcessors.Create<ICCTransactionGetter>(graph, processingCenterID)?.GetTransaction(tranId);
    }

    // Keeps what a gateway answered: the external transaction of the document and the call (CCProcTran).
    public class CCPaymentProcessingGraph : PXGraph<CCPaymentProcessingGraph>
    {
        public virtual void RecordCredit(ARPayment doc, TranRecordData tran) => Record(doc, tran, "CDT", null);

        // tranType: "AUT", "AAC", "CAP", "PAC", "CDT", "VDG"; the external state is the operation and S(ucceeded), F(ailed)
        // or, without a TranStatus (a hosted form not answered yet), P(ending), not completed.
        internal void Record(ARPayment doc, TranRecordData tran, string tranType, Guid? noteID)
        {
            bool approved = tran.TranStatus == "APR", pending = tran.TranStatus == null;
            string operation = tranType == "AUT" ? "AU" : tranType == "CDT" ? "CD" : tranType == "VDG" ? "VD" : "CA";
            var external = (ExternalTransaction)Caches[typeof(ExternalTransaction)].Insert(new ExternalTransaction
            {
                NoteID = noteID ?? Guid.NewGuid(),
                DocType = doc.DocType,
                RefNbr = doc.RefNbr,
                ProcessingCenterID = tran.ProcessingCenterId,
                Active = approved && tranType != "VDG",
                Completed = !pending,
                ProcStatus = operation + (pending ? "P" : approved ? "S" : "F"),
            });
            Persist();
            var call = (CCProcTran)Caches[typeof(CCProcTran)].Insert(new CCProcTran
            {
                TransactionID = external.TransactionID,
                PMInstanceID = doc.PMInstanceID,
                DocType = doc.DocType,
                RefNbr = doc.RefNbr,
                ProcessingCenterID = tran.ProcessingCenterId,
                TranType = tranType,
                TranStatus = tran.TranStatus,
                PCTranNumber = tran.ExternalTranId,
                CreatedDateTime = tran.TransactionDate ?? DateTime.Now,
            });
            Persist();
            tran.InnerTranId = call.TranNbr;
        }
    }

    public class CCCustomerInformationManagerGraph : PXGraph<CCCustomerInformationManagerGraph>
    {
        // The plug-in finds or creates the payment profile of the card used by the transaction.
        public virtual TranProfile GetOrCreatePaymentProfileByTran(PXGraph graph, ICCPaymentProfileAdapter adapter, string tranId)
        {
            var cpm = adapter.Current as CustomerPaymentMethod ?? throw new PXException("No card is selected.");
            Customer customer = Customer.PK.Find(graph, cpm.BAccountID);
            var creator = CCProcessors.Create<ICCProfileCreator>(graph, cpm.CCProcessingCenterID);
            return creator.GetOrCreatePaymentProfileFromTransaction(tranId, new CreateTranPaymentProfileParams
            {
                PCCustomerId = cpm.CustomerCCPID,
                LocalCustomerId = customer?.AcctCD,
            });
        }
    }
}

namespace PX.Objects.AR.CCPaymentProcessing.Common
{
    // A transaction made outside the processing classes (e.g. on a terminal), to be recorded.
    public class TranRecordData
    {
        public DateTime? TransactionDate { get; set; }
        public string ExternalTranId { get; set; }
        public DateTime? ExpirationDate { get; set; }
        public string ProcessingCenterId { get; set; }
        public string AuthCode { get; set; }
        public string CvvVerificationCode { get; set; }
        public string ResponseText { get; set; }
        public decimal? Amount { get; set; }

        // "APR", "DEC" or "ERR".
        public string TranStatus { get; set; }

        // CCProcTran.TranNbr of the recorded call.
        public int? InnerTranId { get; internal set; }
    }
}

namespace PX.Objects.AR.CCPaymentProcessing.Helpers
{
    public class ExternalTransactionState
    {
        public bool IsActive { get; internal set; }
        public bool IsRefunded { get; internal set; }
    }

    public static class ExternalTranHelper
    {
        public static ExternalTransactionState GetActiveTransactionState(PXGraph graph, PXSelectBase<ExternalTransaction> externalTransactions)
        {
            var active = externalTransactions.Select().RowCast<ExternalTransaction>().Where(t => t.Active == true).ToList();
            // Only IsActive and IsRefunded are filled here. Refunded means an active transaction
            // whose status is "CDS". Acumatica's state also reports capture, pre-authorization and
            // void.
            return new ExternalTransactionState
            {
                IsActive = active.Count > 0,
                IsRefunded = active.Any(t => t.ProcStatus == "CDS"),
            };
        }
    }
}

namespace PX.Objects.AR.CCPaymentProcessing.Interfaces
{
    public interface ICCPaymentProfile { }

    public interface ICCPaymentProfileDetail { }

    public interface ICCPaymentMethodDetail { }

    public interface ICCPaymentProfileAdapter
    {
        ICCPaymentProfile Current { get; }
        PXCache Cache { get; }
    }

    public interface ICCPaymentProfileDetailAdapter
    {
        ICCPaymentProfileDetail Current { get; }
        PXCache Cache { get; }
        IEnumerable<Tuple<ICCPaymentProfileDetail, ICCPaymentMethodDetail>> Select(params object[] arguments);
    }
}
