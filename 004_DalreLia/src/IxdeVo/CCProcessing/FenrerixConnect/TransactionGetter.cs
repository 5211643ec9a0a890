/*
 * Reads transactions back from the gateway through a lazily created StaticObjects connection and
 * turns them into TransactionData. The constructor finds the processing center by its stored
 * LocationID detail and puts that id on the connection. GetUnsettledTransactions selects that
 * center's recent database transactions that have no status yet. It looks each one up at the
 * gateway through LookupTran by its note id, then overrides the type from the locally stored
 * processing record through ResetTranType. GetTransaction and GetTransactionsByCustomer are thin
 * paths over these same lookups, the latter filtering by customer and paging.
 */
using Fenrerix.Wrappers.MiteNo;
using System;
using System.Collections.Generic;
using System.Linq;
using PX.Data;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Objects.PO;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.EP;
using DalreLia.DACExt.IxdeVoFeatures;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class TransactionGetter : ICCTransactionGetter
    {
        /// <summary>
        /// Cache for the connection object, created on the first read of IxdeVoObj and reused for
        /// the life of this instance.
        /// </summary>
        StaticObjects _IxdeVoObj;
        readonly IEnumerable<SettingsValue> _Settings;

        /// <summary>
        /// Builds the connection from _Settings on first access; if the initializer returns null,
        /// it is called again on every later access.
        /// </summary>
        StaticObjects IxdeVoObj
        {
            get
            {
                if (_IxdeVoObj == null) _IxdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);

                return _IxdeVoObj;
            }
        }

        /// <summary>
        /// Finds the processing center whose "LocationID" detail equals the LocationID setting in
        /// its stored form (Base64 of the UTF-16 bytes); with no match the center id becomes an
        /// empty string.
        /// </summary>
        public TransactionGetter(IEnumerable<SettingsValue> settings)
        {
            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            // _Settings must be assigned before IxdeVoObj is first read on the next line, because
            // the initializer is given _Settings.
            _Settings = settings;

            if (IxdeVoObj != null)
            {
                // Example of the stored form: a setting value "AB" becomes the UTF-16 bytes 41 00
                // 42 00, which is matched as "QQBCAA==". Only the first matching detail row is
                // used.
                string processingCenterID = GraphHelper.RowCast<CCProcessingCenterDetail>(
                    PXSelect<CCProcessingCenterDetail,
                    Where<CCProcessingCenterDetail.detailID, Equal<Required<CCProcessingCenterDetail.detailID>>,
                    And<CCProcessingCenterDetail.value, Equal<Required<CCProcessingCenterDetail.value>>>>>.
                    Select(graph, "LocationID", Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(_Settings.FirstOrDefault(r => r.DetailID == "LocationID")?.Value ?? "")))).FirstOrDefault()?.ProcessingCenterID ?? "";
                // GetUnsettledTransactions later restricts its database query to this center id.
                IxdeVoObj.ProcessingCenterID = processingCenterID;
            }
        }
        /// <summary>
        /// Returns null when neither gateway lookup in LookupTran finds the transaction.
        /// </summary>
        public TransactionData GetTransaction(string transactionId)
        {
            return LookupTran(transactionId);
        }

        /// <summary>
        /// The id may carry a type after a '|', as in "abc|Credit": only "abc" is sent to the
        /// gateway, and "Credit" is used only by the default branch of the status switch below.
        /// </summary>
        TransactionData LookupTran(string transactionId)
        {
            ARPaymentEntry graph = PXGraph.CreateInstance<ARPaymentEntry>();

            string[] transactionIdArray = transactionId?.Split('|');
            TransactionData transactionData = null;
            // First tries the id as a gateway transaction id.
            var transaction = IxdeVoObj.fenrerixCon.RunInquiry(transactionIdArray?.FirstOrDefault());
            if (transaction == null)
            {
                // Falls back to treating the id as an order number and keeps the newest match by
                // created_ts; entries with no timestamp sort as 0, so they come last.
                transaction = IxdeVoObj.fenrerixCon.RunInquiryByOrderNum(transactionIdArray?.FirstOrDefault())?.OrderByDescending(t => t.created_ts ?? 0)?.FirstOrDefault();
            }
            if (transaction != null)
            {
                ExternalTransaction arTran = null;
                // The order number maps back to an ExternalTransaction only when it is a 32-digit
                // hex GUID with no dashes, the form DoTransaction sends from TranUID; otherwise
                // arTran stays null.
                if (Guid.TryParseExact(transaction.order_num, "N", out Guid tranGuid))
                    arTran = PXSelect<ExternalTransaction, Where<ExternalTransaction.noteID, Equal<Required<ExternalTransaction.noteID>>>>.Select(graph, tranGuid);

                // Doc type and ref nbr are joined with no separator, e.g. "PMT" and "000123" give
                // "PMT000123"; with no ExternalTransaction the result is an empty string.
                var tranNbr = $"{arTran?.DocType}{arTran?.RefNbr}";
                transactionData = new TransactionData
                {
                    Amount = transaction.transaction_amount.GetValueOrDefault(),
                    AuthCode = transaction.auth_code,
                    DocNum = tranNbr,
                    AccountNumber = transaction.account_vault_id,
                    CustomerId = transaction.contact_id,
                    ResponseReasonText = transaction.verbiage,
                    TranID = transaction.id
                };
                var payment = ARPayment.PK.Find(graph, arTran?.DocType, arTran?.RefNbr);

                // PaymentId is set only when the gateway returns a non-empty vault id; otherwise
                // it keeps its default.
                if (!string.IsNullOrEmpty(transaction.account_vault_id))
                    transactionData.PaymentId = transaction.account_vault_id;

                if (Guid.TryParseExact(transaction.order_num, "N", out Guid tranUid))
                    transactionData.TranUID = tranUid;

                try
                {
                    // created_ts is taken as seconds since 1970-01-01, e.g. 86400 gives 1970-01-02
                    // 00:00. A value out of DateTime's range throws, is swallowed, and leaves
                    // SubmitTime unset.
                    transactionData.SubmitTime = new System.DateTime(1970, 1, 1).AddSeconds(transaction.created_ts ?? 0);
                }
                catch (Exception) { }

                // The status tells approved sale, auth only, refund, void and decline apart.
                switch ((Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID)transaction.status_id)
                {
                    // An approved sale with an amount of zero or less leaves TranType at its
                    // default.
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.ApprovedSale:
                        if (transactionData.Amount > 0)
                            transactionData.TranType = CCTranType.AuthorizeAndCapture;
                        break;
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.AuthOnlySale:
                        transactionData.TranType = CCTranType.AuthorizeOnly;
                        break;
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Refunded:
                        transactionData.TranType = CCTranType.Credit;
                        // A refund amount is made positive, e.g. -25.00 becomes 25.00.
                        transactionData.Amount = Math.Abs(transactionData.Amount);
                        break;
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Voided:
                        transactionData.TranType = CCTranType.Void;
                        break;
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Declined:
                        // A declined transaction takes its type from the locally stored record; if
                        // there is no such record, TranType is left unchanged.
                        ResetTranType(arTran, transactionData);
                        if (transactionData.Amount > 0)
                        {
                            //dont change tran type for update tasks
                        }
                        else
                        {
                            transactionData.Amount = Math.Abs(transactionData.Amount);
                        }
                        break;
                    default:
                        // For any other status, a type name after the '|' is parsed by name, e.g.
                        // "abc|Void" gives Void; a name that is not a CCTranType member makes
                        // Enum.Parse throw.
                        if (transactionIdArray?.Length > 1)
                            transactionData.TranType = (CCTranType)Enum.Parse(typeof(CCTranType), transactionIdArray[1]);
                        else
                            transactionData.TranType = CCTranType.AuthorizeAndCapture;
                        break;
                }

                // A null account type is treated like an unknown one and gives Other with code
                // "OTH".
                switch (transaction.account_type ?? "")
                {
                    case "visa":
                        transactionData.CardTypeCode = CCCardType.Visa;
                        transactionData.CardType = "VIS";
                        break;
                    case "mc":
                        transactionData.CardTypeCode = CCCardType.MasterCard;
                        transactionData.CardType = "MSC";
                        break;
                    case "amex":
                        transactionData.CardTypeCode = CCCardType.AmericanExpress;
                        transactionData.CardType = "AME";
                        break;
                    case "disc":
                        transactionData.CardTypeCode = CCCardType.Discover;
                        transactionData.CardType = "DSC";
                        break;
                    default:
                        transactionData.CardTypeCode = CCCardType.Other;
                        transactionData.CardType = "OTH";
                        break;
                }

                // Only Failed maps to Error and only Declined to Declined; every other status,
                // voided and refunded included, is reported as Approved.
                switch ((Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID)transaction.status_id)
                {
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Failed:
                        transactionData.TranStatus = CCTranStatus.Error;
                        break;
                    case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Declined:
                        transactionData.TranStatus = CCTranStatus.Declined;
                        break;
                    default:
                        transactionData.TranStatus = CCTranStatus.Approved;
                        break;
                }
            }

            return transactionData;
        }

        public IEnumerable<TransactionData> GetTransactionsByCustomer(string customerProfileId, TransactionSearchParams searchParams = null)
        {
            // If the unsettled lookup yields null, an empty list is returned instead. The page of the
            // search is taken from the customer's transactions, not from all of them.
            var transactions = (GetUnsettledTransactions(searchParams?.Limit > 0 ? new TransactionSearchParams { PaymentProfileId = searchParams.PaymentProfileId } : searchParams)?.Where(t => t.CustomerId == customerProfileId)) ?? new List<TransactionData>();

            // Example: Offset 10 and Limit 5 return the customer's 11th to 15th transactions.
            // Without a positive Limit, the Where is returned unevaluated, so the customer filter
            // runs only when the caller enumerates the result.
            return searchParams?.Limit > 0 ? transactions.Skip(searchParams.Offset).Take(searchParams.Limit).ToList() : transactions;
        }

        /// <summary>
        /// With a PaymentProfileId, only transactions whose gateway vault id equals it are kept.
        /// Paging is applied last, after this filtering.
        /// </summary>
        public IEnumerable<TransactionData> GetUnsettledTransactions(TransactionSearchParams searchParams = null)
        {
            var result = new List<TransactionData>();

            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            // The cutoff is midnight UTC two days back, so a run at any hour of day D covers
            // everything since D-2 00:00. The join returns one row per matching CCProcTran row, so
            // an external transaction with several such rows is looked up several times.
            var respList = PXSelectJoin<ExternalTransaction,
                InnerJoin<CCProcTran, On<CCProcTran.transactionID, Equal<ExternalTransaction.transactionID>>>,
                Where<CCProcTran.tranStatus, IsNull,
                And<CCProcTran.createdDateTime, GreaterEqual<Required<CCProcTran.createdDateTime>>,
                And<ExternalTransaction.processingCenterID, Equal<Required<ExternalTransaction.processingCenterID>>>>>>.Select(graph, DateTime.UtcNow.AddDays(-2).Date, IxdeVoObj.ProcessingCenterID);
            foreach (ExternalTransaction tran in respList)
            {
                // The note id is formatted without dashes so that it matches the order number
                // DoTransaction sent from TranUID.
                var transactionData = LookupTran(tran.NoteID.ToString().Replace("-",""));
                if (transactionData != null)
                {
                    // The locally stored type overrides the type derived from the gateway status
                    // in LookupTran.
                    ResetTranType(tran, transactionData);
                    if (!string.IsNullOrWhiteSpace(searchParams?.PaymentProfileId))
                    {
                        if (transactionData.PaymentId == searchParams.PaymentProfileId)
                        {
                            result.Add(transactionData);
                        }
                    }
                    else
                    {
                        result.Add(transactionData);
                    }
                }
            }

            // Paging runs after the profile filter, so Offset counts only matching transactions.
            return searchParams?.Limit > 0 ? result.Skip(searchParams.Offset).Take(searchParams.Limit).ToList() : result;
        }
        /// <summary>
        /// Looks up the stored processing record by TransactionID in a new graph. If no record is
        /// found, the type is left unchanged, and an unrecognized stored code falls back to
        /// AuthorizeAndCapture.
        /// </summary>
        static void ResetTranType(ExternalTransaction tran, TransactionData inq)
        {
            var ixdevoTran = VCPCCProcTran.PK.Find(PXGraph.CreateInstance<CCProcessingCenterMaint>(), tran?.TransactionID);
            if (ixdevoTran != null)
            {
                switch (ixdevoTran.TranType)
                {
                    case "AUT":
                        inq.TranType = CCTranType.AuthorizeOnly;
                        break;
                    case "AAC":
                        inq.TranType = CCTranType.AuthorizeAndCapture;
                        break;
                    case "CAP":
                        inq.TranType = CCTranType.CaptureOnly;
                        break;
                    case "PAC":
                        inq.TranType = CCTranType.PriorAuthorizedCapture;
                        break;
                    case "CDT":
                        inq.TranType = CCTranType.Credit;
                        break;
                    case "VDG":
                        inq.TranType = CCTranType.Void;
                        break;
                    default:
                        inq.TranType = CCTranType.AuthorizeAndCapture;
                        break;
                }
            }
        }
    }
}
