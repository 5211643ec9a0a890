/*
 * Carries out card transactions for the payment framework. It turns a ProcessingInput into calls
 * on a card gateway client and maps the reply back into a ProcessingResult. DoTransaction first
 * fills in a missing expiry for a stored card through GetExpDate. It then builds one dictionary of
 * optional fields and passes it to whichever of Authorize, Capture, Refund or Void the transaction
 * type selects. The gateway client is built on first use from the constructor's settings and
 * reused for later calls on the same instance. Any exception is written to the trace and rethrown.
 */
using PX.CCProcessingBase;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.CCProcessing.V2
{
    public class TransactionProcessor : ICCTransactionProcessor
    {
        /// <summary>
        /// Cached gateway wrapper, null until the IxdeVoObj getter first runs.
        /// </summary>
        private StaticObjects _IxdeVoObj = null;
        private StaticObjects IxdeVoObj
        {
            get
            {
                // Built once per processor from a new processing-center graph and the settings
                // given to the constructor; every later read returns this same object.
                if (_IxdeVoObj == null)
                    _IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _settings);
                return _IxdeVoObj;
            }
        }
        /// <summary>
        /// Settings held as given and read only when the gateway wrapper is first built.
        /// </summary>
        private readonly IEnumerable<SettingsValue> _settings;

        /// <summary>
        /// Keeps the first two and last two characters of a longer expiry string, e.g. "122025"
        /// becomes "1225"; null stays null, and four or fewer characters pass through.
        /// DoTransaction already passes an "MMyy" string, so there it returns its input unchanged.
        /// </summary>
        internal string ExpDate(string exDate)
        {
            if (exDate == null)
            {
                return null;
            }
            else if (exDate.Length > 4)
            {
                return exDate.Substring(0, 2) + exDate.Substring(exDate.Length - 2, 2);
            }
            return exDate;
        }

        public TransactionProcessor(IEnumerable<SettingsValue> settingValues)
        {
            _settings = settingValues;
        }

        /// <summary>
        /// Reads a stored card's expiry from the gateway. AcctID may carry its own profile as
        /// "profile~account": "P1~A2" queries profile P1 and account A2 whatever ProfileID says,
        /// and "a~b~c" uses "a" and "c". Without "~", the whole AcctID is the account and ProfileID
        /// is used.
        /// </summary>
        public static DateTime? GetExpDate(StaticObjects IxdeVoObj, string ProfileID, string AcctID)
        {
            string acctId = "";
            //Check Acct Id for Profile and override provided Profile ID
            var parts = AcctID.Split('~');

            acctId = parts.Last();

            if (parts.Length > 1)
            {
                if (parts.FirstOrDefault() != ProfileID)
                    ProfileID = parts.FirstOrDefault();
            }

            var res = IxdeVoObj.cardCon.ProfileGet(ProfileID, acctId);

            // A blank expiry gives null, which DoTransaction treats as a missing expiry.
            if (string.IsNullOrWhiteSpace(res.expiry))
                return null;

            DateTime exDate;

            // Only exactly four digits, month then two-digit year, parse: "1225" gives the first
            // day of December 2025; any other form returns null.
            if (DateTime.TryParseExact(res.expiry, "MMyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out exDate))
            {
                return exDate.Year < 2000 ? exDate.AddYears(100) : exDate; // "yy" reads 30-99 as 19xx
            }

            return null;
        }

        /// <summary>
        /// Returns a result whose ResponseCode is "A" on approval or "D" on decline. An error reply
        /// is filled in as "E" but then thrown as a PXException rather than returned.
        /// </summary>
        public ProcessingResult DoTransaction(ProcessingInput inputData)
        {
            try
            {
                // The expiry lookup runs only for a stored card (both profile IDs present) that
                // has no expiry set yet.
                if (!String.IsNullOrWhiteSpace(inputData.CardData.PaymentProfileID)
                    &&
                    !String.IsNullOrWhiteSpace(inputData.CustomerData.CustomerProfileID)
                    && !inputData.CardData.CardExpirationDate.HasValue
                    )
                {
                    inputData.CardData.CardExpirationDate = GetExpDate(IxdeVoObj, inputData.CustomerData.CustomerProfileID, inputData.CardData.PaymentProfileID);
                    var graph = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
                    // The payment method is found by the payment profile ID and is used here only
                    // to tell whether it is ACH.
                    var paymentMethod = VCPPaymentMethod.UK.Find(graph, inputData.CardData.PaymentProfileID);
                    var paymentExt = PXCache<PaymentMethod>.GetExtension<VCPPaymentMethod>(paymentMethod);

                    // An ACH method may go on without an expiry; any other method without one is
                    // refused before the gateway is called.
                    if ((!inputData.CardData.CardExpirationDate.HasValue && !(paymentExt.UsrVCPIsACH ?? false)))
                        throw new PXException("Missing or Invalid Expiration Date");
                }
                var processResult = new ProcessingResult();
                // Dictionary.Add throws on a repeated key, so each branch below adds each key at
                // most once.
                var OptionalParam = new Dictionary<string, string>();
                OptionalParam.Add("email", inputData.CustomerData.Email);

                string payProfileID = "";

                // The profile is sent as "customer/account": "C1~A2" becomes "C1/A2", and a plain
                // "A2" with customer profile "C1" also becomes "C1/A2". Without a payment profile
                // ID, no profile entry is added.
                if (!String.IsNullOrWhiteSpace(inputData.CardData.PaymentProfileID))
                    if(inputData.CardData.PaymentProfileID.Contains("~"))
                        OptionalParam.Add("profile", inputData.CardData.PaymentProfileID.Replace("~","/"));
                    else
                        OptionalParam.Add("profile", inputData.CustomerData.CustomerProfileID + "/" + inputData.CardData.PaymentProfileID);
                // Stays null for transaction types the switch does not handle, so no gateway call
                // is made and an empty result is returned.
                var Result = default(CardConnectResponse);
                if (!string.IsNullOrWhiteSpace(inputData.CardData.CVV))
                {
                    OptionalParam.Add("cvv2", inputData.CardData.CVV);
                }
                PXTrace.WriteInformation("Amount:" + inputData.Amount.ToString());
                OptionalParam.Add("Name", inputData.CustomerData.CustomerName);
                string cardNumber = inputData.CardData.CardNumber;
                // Only the last four digits reach the trace, e.g. "4111111111111111" logs
                // "****1111"; null or four or fewer characters log "****".
                PXTrace.WriteInformation("CC Num:" + (cardNumber != null && cardNumber.Length > 4 ? "****" + cardNumber.Substring(cardNumber.Length - 4) : "****"));
                PXTrace.WriteInformation("Token CC Num:" + inputData.CardData.PaymentProfileID);

                // Sale, pre-auth, capture-only and a credit with no original transaction all go
                // through Authorize. Prior capture, void and refund act on OrigTranID instead.
                switch (inputData.TranType)
                {
                    case CCTranType.AuthorizeAndCapture: // Usually for sales

                        OptionalParam.Add("capture", "Y");
                        if (inputData.DocumentData != null && inputData.DocumentData.DocumentDetails != null && inputData.DocumentData.DocumentDetails.Count > 0)
                        {
                            // The order ID prefers the transaction UID and otherwise uses the
                            // first detail line's item ID; the invoice ID is always that item ID
                            // here.
                            OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocumentDetails[0].ItemID);
                            OptionalParam.Add("invoiceid", inputData.DocumentData.DocumentDetails[0].ItemID);
                        }
                        else
                        {
                            // With DocumentData null, the null reference is caught here. If
                            // TranUID is set, orderid is already added and only invoiceid is
                            // skipped; otherwise neither is added.
                            try
                            {
                                OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                                OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                            }
                            catch
                            {
                                PXTrace.WriteInformation("OrderID: No Reference Data");
                            }
                        }
                        // Amount is sent in minor units and truncated, not rounded, e.g. 12.345
                        // becomes "1234". An ACH profile without an expiry is sent without one.
                        Result = IxdeVoObj.cardCon.Authorize(payProfileID, ExpDate(inputData.CardData.CardExpirationDate?.ToString("MMyy")), ((int)(inputData.Amount * 100)).ToString(), inputData.CuryID, OptionalParam);
                        break;

                    case CCTranType.AuthorizeOnly: // Usually for Pre-Auth
                        // Same Authorize call as the sale branch, differing only in the capture
                        // flag "N".
                        OptionalParam.Add("capture", "N");
                        if (inputData.DocumentData != null && inputData.DocumentData.DocumentDetails != null && inputData.DocumentData.DocumentDetails.Count > 0)
                        {
                            OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocumentDetails[0].ItemID);
                            OptionalParam.Add("invoiceid", inputData.DocumentData.DocumentDetails[0].ItemID);
                        }
                        else
                        {
                            try
                            {
                                OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                                OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                            }
                            catch
                            {
                                PXTrace.WriteInformation("OrderID: No Reference Data");
                            }
                        }

                        // Casting a decimal to int throws OverflowException for amounts above
                        // 21,474,836.47; the outer catch traces that exception and rethrows it.
                        Result = IxdeVoObj.cardCon.Authorize(payProfileID, ExpDate(inputData.CardData.CardExpirationDate?.ToString("MMyy")), ((int)(inputData.Amount * 100)).ToString(), inputData.CuryID, OptionalParam);

                        break;

                    // Unlike the sale and pre-auth branches, this branch builds both IDs from
                    // document type and number even when detail lines exist, e.g. "INV" and
                    // "000123" give "INV000123".
                    case CCTranType.CaptureOnly:

                        OptionalParam.Add("capture", "Y");
                        if (inputData.DocumentData != null && inputData.DocumentData.DocumentDetails != null && inputData.DocumentData.DocumentDetails.Count > 0)
                        {
                            OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                            OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                        }
                        else
                        {
                            try
                            {
                                OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                                OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                            }
                            catch
                            {
                                PXTrace.WriteInformation("OrderID: No Reference Data");
                            }
                        }

                        Result = IxdeVoObj.cardCon.Authorize(payProfileID, ExpDate(inputData.CardData.CardExpirationDate?.ToString("MMyy")), ((int)(inputData.Amount * 100)).ToString(), inputData.CuryID, OptionalParam);
                        break;

                    case CCTranType.Credit: // Usually for Refunds
                        // A credit without an original transaction is sent as an Authorize with a
                        // negated amount, e.g. 25.00 becomes "-2500". With an original
                        // transaction, it refunds that transaction for the positive amount.
                        if (String.IsNullOrWhiteSpace(inputData.OrigTranID))
                        {
                            OptionalParam.Add("capture", "Y");
                            if (inputData.DocumentData != null && inputData.DocumentData.DocumentDetails != null && inputData.DocumentData.DocumentDetails.Count > 0)
                            {
                                OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                                OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                            }
                            else
                            {
                                try
                                {
                                    OptionalParam.Add("orderid", inputData.TranUID?.ToString() ?? inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                                    OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                                }
                                catch
                                {
                                    PXTrace.WriteInformation("OrderID: No Reference Data");
                                }
                            }
                            Result = IxdeVoObj.cardCon.Authorize(payProfileID, ExpDate(inputData.CardData.CardExpirationDate?.ToString("MMyy")), ((int)(inputData.Amount * 100) * -1).ToString(), inputData.CuryID, OptionalParam);

                        }
                        else
                        {
                            Result = IxdeVoObj.cardCon.Refund(inputData.OrigTranID, ((int)(inputData.Amount * 100)).ToString(), OptionalParam);
                        }
                        break;


                    // Capture of an earlier authorization identified by OrigTranID; only invoiceid
                    // is added, with no capture flag or order ID.
                    case CCTranType.PriorAuthorizedCapture: // Capture

                        PXTrace.WriteInformation("OrigRefNbr:" + inputData.OrigTranID);
                        if (inputData.DocumentData != null && inputData.DocumentData.DocumentDetails != null && inputData.DocumentData.DocumentDetails.Count > 0)
                            OptionalParam.Add("invoiceid", inputData.DocumentData.DocumentDetails[0].ItemID);
                        else
                        {
                            try
                            {                               
                                OptionalParam.Add("invoiceid", inputData.DocumentData.DocType + inputData.DocumentData.DocRefNbr);
                            }
                            catch
                            {
                                PXTrace.WriteInformation("OrderID: No Reference Data");
                            }
                        }
                        Result = IxdeVoObj.cardCon.Capture(inputData.OrigTranID, ((int)(inputData.Amount * 100)).ToString(), OptionalParam);
                        break;
                    case CCTranType.Void:
                        // A void sends no amount, but it still carries the email, profile and name
                        // entries built above.
                        Result = IxdeVoObj.cardCon.Void(inputData.OrigTranID, OptionalParam);
                        break;

                    case CCTranType.VoidOrCredit:
                        // A void is preferred over a refund. When the inquiry returns null,
                        // neither flag is "Y", so the CCProcessingException below is thrown,
                        // traced by the first catch and rethrown.
                        var inquiry = IxdeVoObj.cardCon.Inquire(inputData.OrigTranID);
                        if (inquiry?.voidable == "Y")
                        {
                            Result = IxdeVoObj.cardCon.Void(inputData.OrigTranID, OptionalParam);
                        }
                        else if (inquiry?.refundable == "Y")
                        {
                            // The refund is for the full input amount in minor units, e.g. 40.00
                            // becomes "4000".
                            Result = IxdeVoObj.cardCon.Refund(inputData.OrigTranID, ((int)(inputData.Amount * 100)).ToString(), OptionalParam);
                        }
                        else
                        {
                            throw new CCProcessingException("Unable to Void or Refund", CCProcessingException.ExceptionReason.PoorlyConfigured);
                        }
                        break;
                    default:
                        break;
                }

                // The error is held until all result fields are set, but the caller then gets only
                // the exception with the text "Error"; the gateway's code and message reach only
                // the trace.
                PXException PXex = null;

                if (Result != null)
                {

                    PXTrace.WriteInformation(Result.resptext);

                    // Only the first letter of respstat counts, in either case: "A" is approved,
                    // "C" becomes decline "D", and anything else is an error. An empty respstat
                    // throws from Substring.
                    switch (Result.respstat.ToUpper().Substring(0,1))
                    {
                        case "A":
                            // The gateway reference becomes the transaction number only on
                            // approval; the auth code is kept only when it is not blank.
                            processResult.TransactionNumber = Result.retref;
                            if (!string.IsNullOrWhiteSpace(Result.authcode))
                                processResult.AuthorizationNbr = Result.authcode;
                            processResult.ResponseCode = "A";
                            break;
                        case "C":
                            processResult.ResponseCode = "D";
                            break;
                        default:
                            processResult.ResponseCode = "E";
                            PXex = new PXException("Error");
                            PXTrace.WriteInformation("ErrorCode: " + Result.respcode);
                            PXTrace.WriteInformation("Error Message: " + Result.resptext);
                            break;
                    }

                    processResult.ResponseText = Result.resptext;
                    processResult.ResponseReasonCode = Result.respproc;
                    processResult.ResponseReasonText = Result.resptext;
                    // Single-letter CVV codes map to the framework's statuses, and any other
                    // letter becomes Unknown. A null code leaves the status unset.
                    if (Result.cvvresp != null)
                    {
                        switch (Result.cvvresp)
                        {
                            case "M":
                                processResult.CcvVerificatonStatus = CcvVerificationStatus.Match;
                                break;
                            case "N":
                                processResult.CcvVerificatonStatus = CcvVerificationStatus.NotMatch;
                                break;
                            case "P":
                                processResult.CcvVerificatonStatus = CcvVerificationStatus.NotProcessed;
                                break;
                            case "S":
                                processResult.CcvVerificatonStatus = CcvVerificationStatus.ShouldHaveBeenPresent;
                                break;
                            case "U":
                                processResult.CcvVerificatonStatus = CcvVerificationStatus.IssuerUnableToProcessRequest;
                                break;
                            default:
                                processResult.CcvVerificatonStatus = CcvVerificationStatus.Unknown;
                                break;
                        }
                    }
                }
                if (PXex != null) throw PXex;
                return processResult;
            }
            catch (CCProcessingException ex)
            {
                // Both handlers trace the exception and rethrow it unchanged, so callers still see
                // its original type and stack.
                PXTrace.WriteError(ex);
                throw;
            }
            catch (Exception ex)
            {
                PXTrace.WriteError(ex);
                throw;
            }
        }


    }
}
