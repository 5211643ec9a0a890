/*
 * Looks up card transactions at the payment gateway and turns each gateway inquiry into a
 * TransactionData record for the processing framework. The constructor stores the settings. It
 * finds the processing center whose MerchantId detail matches and stores that center's ID on a
 * gateway helper, which is created lazily on first use. LookupTran does the shared work:
 * GetTransaction calls it with a transaction ID, and GetUnsettledTransactions calls it with the
 * note ID of each open external transaction. GetTransactionsByCustomer filters and pages the
 * unsettled list by customer. A lookup may also write a matching stored payment method back onto
 * the payment record.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.AR;
using DalreLia.OtherClasses;
using DalreLia.DACExt.IxdeVoFeatures;
using System.Globalization;
using Newtonsoft.Json;
using PX.Objects.CA;
using System.Text;
using PX.Common;
using PX.Objects.CA.Repositories;

namespace IxdeVo.CCProcessing.V2
{
    public class TransactionGetter : ICCTransactionGetter
    {
        private StaticObjects _IxdeVoObj = null;
        private readonly IEnumerable<SettingsValue> _Settings;

        /// <summary>
        /// Creates the gateway helper from _Settings on first access and reuses it afterward, so
        /// _Settings must already be assigned before the first read.
        /// </summary>
        private StaticObjects IxdeVoObj
        {
            get
            {
                if (_IxdeVoObj is null)
                {
                    _IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
                }
                return _IxdeVoObj;
            }
        }

        public TransactionGetter(IEnumerable<SettingsValue> settings)
        {
            
            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            _Settings = settings;
            // Reading the property here triggers the lazy creation, which is why _Settings is
            // assigned on the line above.
            if (IxdeVoObj is not null)
            {
                // The stored detail value is compared with the MerchantId setting encoded as
                // Base64 of its UTF-16 bytes, so only a value stored in exactly that encoding
                // matches. With no match, ProcessingCenterID is set to an empty string.
                string processingCenterID = GraphHelper.RowCast<CCProcessingCenterDetail>(PXSelectBase<CCProcessingCenterDetail,
                                        PXSelect<CCProcessingCenterDetail, 
                                            Where<CCProcessingCenterDetail.detailID, Equal<Required<CCProcessingCenterDetail.detailID>>,
                                            And<CCProcessingCenterDetail.value, Equal<Required<CCProcessingCenterDetail.value>>>>>.Config>.Select(graph,
                                                    "MerchantId",
                                                    Convert.ToBase64String(Encoding.Unicode.GetBytes(settings.FirstOrDefault(r => r.DetailID == "MerchantId")?.Value ?? "")))
                                    ).FirstOrDefault()?.ProcessingCenterID ?? "";
                IxdeVoObj.ProcessingCenterID = processingCenterID;
            }
        }

        /// <summary>
        /// Gets transaction information from the gateway by transaction id.
        /// </summary>
        public TransactionData GetTransaction(string transactionId)
        {
            return LookupTran(transactionId, false);
        }

        /// <summary>
        /// When guid is true, transactionId is treated as a note ID and sent as the gateway order
        /// ID. Otherwise the text before the first dash is the gateway reference. Returns null when
        /// the gateway reports no amount.
        /// </summary>
        private TransactionData LookupTran(string transactionId, bool guid)
        {
            var graph = PXGraph.CreateInstance<ARPaymentEntry>();
            // After the split, element 0 is sent to the gateway and element 1 may be parsed as a
            // CCTranType name further down. The last element is tried as a note ID.
            string[] SplitResult = transactionId?.Split('-');
            TransactionData result = null;
            
            // The order-ID inquiry is used only when guid is requested and the whole text parses
            // as a Guid. Otherwise the first dash-separated part is used, or an empty string when
            // the ID is null.
            var Inq = guid && Guid.TryParse(transactionId, out _) ? IxdeVoObj.cardCon.InquireByOrderID(transactionId) : IxdeVoObj.cardCon.Inquire(SplitResult?[0] ?? "");
            ExternalTransaction tran = null;
            string docNum = "";
            // The note ID comes from the gateway's order ID first and falls back to the last
            // dash-separated part. It links the gateway record to the local ExternalTransaction,
            // whose document type and reference number are joined into DocNum.
            if (Guid.TryParse(Inq.orderId, out Guid noteID) || Guid.TryParse(SplitResult?.Last(), out noteID))
            {
                tran = PXSelect<ExternalTransaction,
                            Where<ExternalTransaction.noteID,
                                Equal<Required<ExternalTransaction.noteID>>>>.Select(graph, noteID);
                docNum = tran?.DocType + tran?.RefNbr;
            }

            if (!(string.IsNullOrEmpty(Inq.amount)))
            {
                // The gateway's amount has a dot for its decimal point; a malformed one throws.
                result = new TransactionData
                {
                    Amount = decimal.Parse(Inq.amount, CultureInfo.InvariantCulture),
                    AuthCode = Inq.authcode,
                    DocNum = docNum,
                    AccountNumber = Inq.token,
                    CustomerId = Inq.profileid,
                    ResponseReasonText = Inq.resptext,
                    TranID = Inq.retref,
                };

                // When no ExternalTransaction matched, both keys are null, no payment is found,
                // and the stored-method sync below is skipped.
                ARPayment payment = ARPayment.PK.Find(graph, tran?.DocType, tran?.RefNbr);
                if (payment != null)
                {

                    // Finds the customer's stored payment method holding this token. Its CCPID
                    // detail is in profile~account form, and the part before the tilde becomes the
                    // customer ID.
                    CustomerPaymentMethod PayMethod = VCPCustomerFunctions.FindToken(Inq.token, tran.ProcessingCenterID, payment.PaymentMethodID, payment.CustomerID);
                    int? PMInstanceID = PayMethod?.PMInstanceID;
                    if (PMInstanceID > 0)
                    {
                        CustomerPaymentMethodDetail customerPaymentMethodDetail =
                            CustomerPaymentMethodDetail.PK.Find(graph, PMInstanceID, payment.PaymentMethodID, "CCPID");
                        result.CustomerId = customerPaymentMethodDetail?.Value?.Split('~').First();
                        result.PaymentId = customerPaymentMethodDetail?.Value;
                        // Writes the found payment method directly to the database when the
                        // payment points at a different one, without going through the graph
                        // cache.
                        if (payment.PMInstanceID != PMInstanceID)
                        {
                            PXDatabase.Update<ARPayment>(new PXDataFieldAssign<ARPayment.pMInstanceID>(PMInstanceID),
                                                            new PXDataFieldRestrict<ARPayment.docType>(payment.DocType),
                                                            new PXDataFieldRestrict<ARPayment.refNbr>(payment.RefNbr));
                        }
                    }
                }
                // When both profile and account IDs are present, the gateway's own values override
                // the PaymentId found above, joined in the same profile~account form.
                if (!String.IsNullOrEmpty(Inq.profileid) && !String.IsNullOrEmpty(Inq.acctid))
                    result.PaymentId = Inq.profileid + "~" + Inq.acctid;

                if (Guid.TryParse(Inq.orderId, out Guid uid))
                    result.TranUID = uid;

                
                // A VCTranUID user field, if present, overrides the TranUID taken from the order
                // ID. A value that fails to parse leaves the earlier TranUID in place.
                var dict = new Dictionary<string, string>();
                foreach (var item in Inq.userfields ?? new())
                    dict.Add(item.Key, item.Value);
                try
                {
                    if (dict.ContainsKey("VCTranUID"))
                        result.TranUID = Guid.Parse(dict["VCTranUID"]);
                }
                catch { }
                // The capture time with seconds is preferred. Without a capture date, the
                // authorization date is used at midnight. An unparsable date leaves SubmitTime
                // unset.
                try
                {
                    if (string.IsNullOrWhiteSpace(Inq.capturedate))
                        result.SubmitTime = DateTime.ParseExact(Inq.authdate, "yyyyMMdd", CultureInfo.InvariantCulture);
                    else
                        result.SubmitTime = DateTime.ParseExact(Inq.capturedate, "yyyyMMddHHmmss", CultureInfo.InvariantCulture);
                }
                catch { }

                // The card type is chosen from the token's second character. For example, a token
                // whose second character is 4 is reported as Visa with code VIS.
                switch (Inq.token?[1])
                {
                    case '3':
                        result.CardTypeCode = CCCardType.AmericanExpress;
                        result.CardType = "AME";
                        break;
                    case '4':
                        result.CardTypeCode = CCCardType.Visa;
                        result.CardType = "VIS";
                        break;
                    case '5':
                        result.CardTypeCode = CCCardType.MasterCard;
                        result.CardType = "MSC";
                        break;
                    case '6':
                        result.CardTypeCode = CCCardType.Discover;
                        result.CardType = "DIS";
                        break;
                    default:
                        result.CardTypeCode = CCCardType.Other;
                        result.CardType = "";
                        break;
                }

                // The settlement status decides the transaction type. For queued or accepted
                // entries, a non-positive amount is treated as a credit and reported as its
                // absolute value.
                switch (Inq.setlstat)
                {
                    case "Authorized":
                        result.TranType = CCTranType.AuthorizeOnly;
                        break;
                    case "Queued for Capture":
                    case "Accepted":
                        if (result.Amount > 0)
                            result.TranType = CCTranType.AuthorizeAndCapture;
                        else
                        {
                            result.TranType = CCTranType.Credit;
                            result.Amount = Math.Abs(result.Amount);
                        }
                        break;
                    // A declined entry takes its type from the local processing record, and a
                    // negative amount is made positive, so -25.00 becomes 25.00.
                    case "Declined":
                        {
                            ResetTranType(tran, result);
                            if (result.Amount > 0)
                                { }
                            else
                                result.Amount = Math.Abs(result.Amount);
                        }
                        break;
                    case "Voided":
                        result.TranType = CCTranType.Void;
                        break;
                    default:
                        // For any other status, the second dash-separated part of a non-Guid
                        // lookup is parsed as a CCTranType name. Enum.Parse throws if it names no
                        // member.
                        if (SplitResult?.Length > 1 && !guid)
                        {
                            result.TranType = (CCTranType)Enum.Parse(typeof(CCTranType), SplitResult[1]);
                        }
                        else
                        {
                            result.TranType = CCTranType.AuthorizeAndCapture;
                        }
                        break;
                }
                // Unlike TranStatusGetter, this mapping also treats B as held for review.
                switch (Inq.respstat)
                {
                    case "A":
                        result.TranStatus = CCTranStatus.Approved;
                        break;
                    case "C":
                    case "B":
                        result.TranStatus = CCTranStatus.HeldForReview;
                        break;
                    default:
                        result.TranStatus = CCTranStatus.Declined;
                        break;
                }
            }
            return result;
        }

        public IEnumerable<TransactionData> GetTransactionsByCustomer(string customerProfileId,
                                                                                TransactionSearchParams searchParams = null)
        {
            // The page of the search is taken from the customer's transactions, not from all of them.
            var transactions = GetUnsettledTransactions(searchParams?.Limit > 0 ? new TransactionSearchParams { PaymentProfileId = searchParams.PaymentProfileId } : searchParams)?.Where(t => t.CustomerId == customerProfileId) ?? new List<TransactionData>();
            // When a limit is set, the unsettled list was fetched without paging, so Offset and
            // Limit are applied here after the customer filter. Without a limit, the filtered
            // sequence is returned unmaterialized.
            return searchParams?.Limit > 0 ? transactions.Skip(searchParams.Offset).Take(searchParams.Limit).ToList() : transactions;
        }

        public IEnumerable<TransactionData> GetUnsettledTransactions(
TransactionSearchParams searchParams = null)
        {
            var results = new List<TransactionData>();

            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            // Selects incomplete external transactions of this processing center whose processing
            // records were created on or after the start of the UTC day two days ago. The inner
            // join yields one row per matching processing record.
            PXResultset<ExternalTransaction> query = PXSelectJoin<ExternalTransaction, InnerJoin<CCProcTran, On<CCProcTran.transactionID, Equal<ExternalTransaction.transactionID>>>,
                    Where<ExternalTransaction.completed, Equal<False>,
                            And<CCProcTran.createdDateTime, GreaterEqual<Required<CCProcTran.createdDateTime>>,
                                And<ExternalTransaction.processingCenterID, Equal<Required<ExternalTransaction.processingCenterID>>>>>>.Select(graph, DateTime.UtcNow.AddDays(-2).Date, IxdeVoObj.ProcessingCenterID);
            foreach (ExternalTransaction extTran in query)
            {
                
                // Each row causes one gateway inquiry, made by order ID using the transaction's
                // note ID.
                TransactionData inq = LookupTran(extTran.NoteID.ToString(), true);
                if (inq is not null)
                {
                    // The local processing record's type replaces the type derived from the
                    // gateway's settlement status.
                    ResetTranType(extTran, inq);
                    // When a PaymentProfileId is given, only entries whose PaymentId equals it
                    // exactly are kept.
                    if (!(string.IsNullOrWhiteSpace(searchParams?.PaymentProfileId)))
                    {
                        if (inq.PaymentId == searchParams.PaymentProfileId)
                        {
                            results.Add(inq);
                        }
                    }
                    else
                    {
                        results.Add(inq);
                    }
                }
            }
            // Offset and Limit page the filtered list only when Limit is positive.
            return (searchParams?.Limit ?? 0) > 0 ? results.Skip(searchParams.Offset).Take(searchParams.Limit).ToList() : results;
        }

        /// <summary>
        /// Maps the local processing record's type code to a CCTranType, with unknown codes treated
        /// as AuthorizeAndCapture. When no record is found, the existing type is left unchanged.
        /// </summary>
        private static void ResetTranType(ExternalTransaction tran, TransactionData inq)
        {
            CCProcTran curTran = VCPCCProcTran.PK.Find(PXGraph.CreateInstance<CCProcessingCenterMaint>(), tran?.TransactionID);
            if (curTran != null)
            {
                switch (curTran.TranType)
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
