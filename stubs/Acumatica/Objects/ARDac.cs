// Stand-in for the Acumatica host: accounts receivable DACs and constants (PX.Objects.AR).
using System;
using PX.Data;
using PX.Data.BQL;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR.CCPaymentProcessing.Interfaces;

namespace PX.Objects.AR
{
    /// <summary>
    /// Stands in for Acumatica's receivables DACs and constants with only a handful of each table's
    /// fields. Each property is paired with its BQL field class, and several tables expose a PK (or
    /// UK) whose Find looks a row up by its key fields.
    /// </summary>
    public class ARRegister : IBqlTable
    {
        [PXDBString(3, IsKey = true)]
        public virtual string DocType { get; set; }
        public abstract class docType : BqlString.Field<docType> { }

        [PXDBString(15, IsKey = true)]
        [PXDefault(ARDocType.NewRefNbr)]
        public virtual string RefNbr { get; set; }
        public abstract class refNbr : BqlString.Field<refNbr> { }

        [PXDBInt]
        public virtual int? BranchID { get; set; }
        public abstract class branchID : BqlInt.Field<branchID> { }

        [PXDBInt]
        public virtual int? CustomerID { get; set; }
        public abstract class customerID : BqlInt.Field<customerID> { }

        [PXDBString(1)]
        [PXDefault(ARDocStatus.Balanced)]
        public virtual string Status { get; set; }
        public abstract class status : BqlString.Field<status> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? Released { get; set; }
        public abstract class released : BqlBool.Field<released> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? PendingProcessing { get; set; }
        public abstract class pendingProcessing : BqlBool.Field<pendingProcessing> { }

        [PXDBDecimal]
        public virtual decimal? CuryOrigDocAmt { get; set; }
        public abstract class curyOrigDocAmt : BqlDecimal.Field<curyOrigDocAmt> { }

        [PXDBDecimal]
        public virtual decimal? OrigDocAmt { get; set; }
        public abstract class origDocAmt : BqlDecimal.Field<origDocAmt> { }
    }

    public class ARPayment : ARRegister
    {
        public class PK : PrimaryKeyOf<ARPayment>.By<docType, refNbr>
        {
            public static ARPayment Find(PXGraph graph, string docType, string refNbr) => FindBy(graph, docType, refNbr);
        }

        public new abstract class docType : BqlString.Field<docType> { }
        public new abstract class refNbr : BqlString.Field<refNbr> { }
        public new abstract class customerID : BqlInt.Field<customerID> { }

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
        public virtual bool? SaveCard { get; set; }
        public abstract class saveCard : BqlBool.Field<saveCard> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsCCPayment { get; set; }
        public abstract class isCCPayment : BqlBool.Field<isCCPayment> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsCCAuthorized { get; set; }
        public abstract class isCCAuthorized : BqlBool.Field<isCCAuthorized> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsCCCaptured { get; set; }
        public abstract class isCCCaptured : BqlBool.Field<isCCCaptured> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsCCRefunded { get; set; }
        public abstract class isCCRefunded : BqlBool.Field<isCCRefunded> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsCCCaptureFailed { get; set; }
        public abstract class isCCCaptureFailed : BqlBool.Field<isCCCaptureFailed> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? CCTransactionRefund { get; set; }
        public abstract class cCTransactionRefund : BqlBool.Field<cCTransactionRefund> { }

        [PXDBString(50)]
        public virtual string RefTranExtNbr { get; set; }
        public abstract class refTranExtNbr : BqlString.Field<refTranExtNbr> { }

        [PXDBString(40)]
        public virtual string ExtRefNbr { get; set; }
        public abstract class extRefNbr : BqlString.Field<extRefNbr> { }

        [PXDBString(255)]
        public virtual string CCPaymentStateDescr { get; set; }
        public abstract class cCPaymentStateDescr : BqlString.Field<cCPaymentStateDescr> { }
    }

    public class ARInvoice : ARRegister
    {
        public new abstract class docType : BqlString.Field<docType> { }
        public new abstract class refNbr : BqlString.Field<refNbr> { }
        public new abstract class customerID : BqlInt.Field<customerID> { }

        [PXDBString(10)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBInt]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBInt]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }

        [PXDBDecimal]
        public virtual decimal? CuryUnpaidBalance { get; set; }
        public abstract class curyUnpaidBalance : BqlDecimal.Field<curyUnpaidBalance> { }
    }

    /// <summary>
    /// Acumatica's ARSetup carries the receivables preferences, but this stub declares no fields at
    /// all.
    /// </summary>
    public class ARSetup : IBqlTable { }

    // A line applying the payment (adjg) to an invoice (adjd).
    public class ARAdjust : IBqlTable
    {
        [PXDBString(3, IsKey = true)]
        public virtual string AdjgDocType { get; set; }
        public abstract class adjgDocType : BqlString.Field<adjgDocType> { }

        [PXDBString(15, IsKey = true)]
        public virtual string AdjgRefNbr { get; set; }
        public abstract class adjgRefNbr : BqlString.Field<adjgRefNbr> { }

        [PXDBString(3, IsKey = true)]
        public virtual string AdjdDocType { get; set; }
        public abstract class adjdDocType : BqlString.Field<adjdDocType> { }

        [PXDBString(15, IsKey = true)]
        public virtual string AdjdRefNbr { get; set; }
        public abstract class adjdRefNbr : BqlString.Field<adjdRefNbr> { }

        [PXDBDecimal]
        public virtual decimal? CuryAdjgAmt { get; set; }
        public abstract class curyAdjgAmt : BqlDecimal.Field<curyAdjgAmt> { }
    }

    public static class ARDocType
    {
        public const string Payment = "PMT";
        public const string Prepayment = "PPM";
        public const string Refund = "REF";
        public const string CashReturn = "RCS";
        internal const string NewRefNbr = "<NEW>";

        public class voidPayment : BqlString.Constant<voidPayment>
        {
            public voidPayment() : base("RPM") { }
        }
    }

    public static class ARPaymentType
    {
        public const string Refund = ARDocType.Refund;
    }

    public static class ARDocStatus
    {
        public const string Balanced = "B";
        public const string CCHold = "W";
        internal const string Closed = "C";
    }

    public class Customer : CR.BAccount
    {
        public class PK : PrimaryKeyOf<Customer>.By<bAccountID>
        {
            public static Customer Find(PXGraph graph, int? bAccountID) => FindBy(graph, bAccountID);
        }

        public class UK : PrimaryKeyOf<Customer>.By<acctCD>
        {
            public static Customer Find(PXGraph graph, string acctCD) => FindBy(graph, acctCD);
        }

        public new abstract class bAccountID : BqlInt.Field<bAccountID> { }
        public new abstract class acctCD : BqlString.Field<acctCD> { }

        [PXDBString(10)]
        public virtual string CustomerClassID { get; set; }
        public abstract class customerClassID : BqlString.Field<customerClassID> { }

        [PXDBInt]
        public virtual int? DefBillAddressID { get; set; }
        public abstract class defBillAddressID : BqlInt.Field<defBillAddressID> { }

        [PXDBInt]
        public virtual int? DefPMInstanceID { get; set; }
        public abstract class defPMInstanceID : BqlInt.Field<defPMInstanceID> { }
    }

    public class CustomerClass : IBqlTable
    {
        [PXDBString(10, IsKey = true)]
        public virtual string CustomerClassID { get; set; }
        public abstract class customerClassID : BqlString.Field<customerClassID> { }

        // "F" forces saving the card of a new payment profile.
        [PXDBString(1)]
        public virtual string SavePaymentProfiles { get; set; }
        public abstract class savePaymentProfiles : BqlString.Field<savePaymentProfiles> { }
    }

    public class CustomerPaymentMethod : IBqlTable, ICCPaymentProfile
    {
        public class PK : PrimaryKeyOf<CustomerPaymentMethod>.By<pMInstanceID>
        {
            public static CustomerPaymentMethod Find(PXGraph graph, int? pMInstanceID) => FindBy(graph, pMInstanceID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBInt]
        public virtual int? BAccountID { get; set; }
        public abstract class bAccountID : BqlInt.Field<bAccountID> { }

        [PXDBString(10)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBString(10)]
        public virtual string CCProcessingCenterID { get; set; }
        public abstract class cCProcessingCenterID : BqlString.Field<cCProcessingCenterID> { }

        [PXDBString(255)]
        public virtual string CustomerCCPID { get; set; }
        public abstract class customerCCPID : BqlString.Field<customerCCPID> { }

        [PXDBString(255)]
        public virtual string Descr { get; set; }
        public abstract class descr : BqlString.Field<descr> { }

        [PXDBBool]
        [PXDefault(true)]
        public virtual bool? IsActive { get; set; }
        public abstract class isActive : BqlBool.Field<isActive> { }

        [PXDBInt]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }

        [PXDBDate]
        public virtual DateTime? ExpirationDate { get; set; }
        public abstract class expirationDate : BqlDateTime.Field<expirationDate> { }

        [PXDBCreatedDateTime]
        public virtual DateTime? CreatedDateTime { get; set; }
        public abstract class createdDateTime : BqlDateTime.Field<createdDateTime> { }
    }

    // One setting of a stored card; "CCPID" holds "profile~account", "TOKEN" the gateway token.
    public class CustomerPaymentMethodDetail : IBqlTable
    {
        public class PK : PrimaryKeyOf<CustomerPaymentMethodDetail>.By<pMInstanceID, paymentMethodID, detailID>
        {
            public static CustomerPaymentMethodDetail Find(PXGraph graph, int? pMInstanceID, string paymentMethodID, string detailID)
                => FindBy(graph, pMInstanceID, paymentMethodID, detailID);
        }

        [PXDBInt(IsKey = true)]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBString(10, IsKey = true)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBString(10, IsKey = true)]
        public virtual string DetailID { get; set; }
        public abstract class detailID : BqlString.Field<detailID> { }

        [PXRSACryptString(255)]
        public virtual string Value { get; set; }
        public abstract class value : BqlString.Field<value> { }
    }

    // The cards of a customer as the Customers screen lists them (a view of CustomerPaymentMethod).
    public class CustomerPaymentMethodInfo : CustomerPaymentMethod
    {
        public new abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }
        public new abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }
        public new abstract class bAccountID : BqlInt.Field<bAccountID> { }
        public new abstract class isActive : BqlBool.Field<isActive> { }
    }

    // A customer profile id that a processing center gave to a customer.
    public class CustomerProcessingCenterID : IBqlTable
    {
        [PXDBIdentity(IsKey = true)]
        public virtual int? InstanceID { get; set; }
        public abstract class instanceID : BqlInt.Field<instanceID> { }

        [PXDBInt]
        public virtual int? BAccountID { get; set; }
        public abstract class bAccountID : BqlInt.Field<bAccountID> { }

        [PXDBString(10)]
        public virtual string CCProcessingCenterID { get; set; }
        public abstract class cCProcessingCenterID : BqlString.Field<cCProcessingCenterID> { }

        [PXDBString(255)]
        public virtual string CustomerCCPID { get; set; }
        public abstract class customerCCPID : BqlString.Field<customerCCPID> { }
    }

    // A card transaction of a document as the gateway knows it.
    public class ExternalTransaction : IBqlTable
    {
        [PXDBIdentity(IsKey = true)]
        public virtual int? TransactionID { get; set; }
        public abstract class transactionID : BqlInt.Field<transactionID> { }

        [PXDBGuid]
        public virtual Guid? NoteID { get; set; }
        public abstract class noteID : BqlGuid.Field<noteID> { }

        [PXDBString(3)]
        public virtual string DocType { get; set; }
        public abstract class docType : BqlString.Field<docType> { }

        [PXDBString(15)]
        public virtual string RefNbr { get; set; }
        public abstract class refNbr : BqlString.Field<refNbr> { }

        [PXDBString(3)]
        public virtual string OrigDocType { get; set; }
        public abstract class origDocType : BqlString.Field<origDocType> { }

        [PXDBString(15)]
        public virtual string OrigRefNbr { get; set; }
        public abstract class origRefNbr : BqlString.Field<origRefNbr> { }

        [PXDBString(10)]
        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : BqlString.Field<processingCenterID> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? Completed { get; set; }
        public abstract class completed : BqlBool.Field<completed> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? Active { get; set; }
        public abstract class active : BqlBool.Field<active> { }

        // Processing state, e.g. "CDS" credited, "CDF" credit failed.
        [PXDBString(3)]
        public virtual string ProcStatus { get; set; }
        public abstract class procStatus : BqlString.Field<procStatus> { }
    }

    // One call to a gateway on behalf of a document.
    public class CCProcTran : IBqlTable
    {
        [PXDBIdentity(IsKey = true)]
        public virtual int? TranNbr { get; set; }
        public abstract class tranNbr : BqlInt.Field<tranNbr> { }

        [PXDBInt]
        public virtual int? TransactionID { get; set; }
        public abstract class transactionID : BqlInt.Field<transactionID> { }

        [PXDBInt]
        public virtual int? PMInstanceID { get; set; }
        public abstract class pMInstanceID : BqlInt.Field<pMInstanceID> { }

        [PXDBString(3)]
        public virtual string DocType { get; set; }
        public abstract class docType : BqlString.Field<docType> { }

        [PXDBString(15)]
        public virtual string RefNbr { get; set; }
        public abstract class refNbr : BqlString.Field<refNbr> { }

        [PXDBString(10)]
        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : BqlString.Field<processingCenterID> { }

        // "AUT", "AAC", "CAP", "PAC", "CDT", "VDG".
        [PXDBString(3)]
        public virtual string TranType { get; set; }
        public abstract class tranType : BqlString.Field<tranType> { }

        // "APR", "DEC", "ERR"; null while unsettled.
        [PXDBString(3)]
        public virtual string TranStatus { get; set; }
        public abstract class tranStatus : BqlString.Field<tranStatus> { }

        [PXDBString(50)]
        public virtual string PCTranNumber { get; set; }
        public abstract class pCTranNumber : BqlString.Field<pCTranNumber> { }

        [PXDBCreatedDateTime]
        public virtual DateTime? CreatedDateTime { get; set; }
        public abstract class createdDateTime : BqlDateTime.Field<createdDateTime> { }
    }
}

namespace PX.Objects.AR.Standalone
{
    public class ARCashSale : ARRegister
    {
        public new abstract class docType : BqlString.Field<docType> { }
        public new abstract class refNbr : BqlString.Field<refNbr> { }
        public new abstract class customerID : BqlInt.Field<customerID> { }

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

        [PXDBString(50)]
        public virtual string RefTranExtNbr { get; set; }
        public abstract class refTranExtNbr : BqlString.Field<refTranExtNbr> { }

        [PXDBDecimal]
        public virtual decimal? CuryDocBal { get; set; }
        public abstract class curyDocBal : BqlDecimal.Field<curyDocBal> { }
    }
}
