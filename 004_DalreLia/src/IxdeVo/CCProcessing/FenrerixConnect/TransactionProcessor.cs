/*
 * Sends payment operations to the gateway through a lazily created StaticObjects connection and
 * turns each reply into a ProcessingResult. DoTransaction chooses a gateway call by transaction
 * type. Saved-card operations send the payment profile as a token, with an order number built from
 * TranUID or the document. Operations on an earlier transaction send that transaction's id. The
 * reply status sets the response code "A", "D" or "E" that TranStatusGetter later reads, and the
 * reply's texts and CVV answer are copied over; ExpDate and GetExpDate help with card expiry
 * formats.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using PX.Data;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Objects.CA;
using Fenrerix.Wrappers.MiteNo;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class TransactionProcessor : ICCTransactionProcessor
    {
        StaticObjects _IxdeVoObj;
        readonly IEnumerable<SettingsValue> _settings;
        /// <summary>
        /// Keeps the first two and last two characters of values longer than four, so "abcdefg"
        /// becomes "abfg" and a value shaped MM/YYYY becomes MMYY. Shorter values pass through
        /// unchanged, and null gives null.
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
            else
            {
                return exDate;
            }
        }

        /// <summary>
        /// Created from _settings on first access and cached; a null result from the initializer is
        /// retried on the next access.
        /// </summary>
        StaticObjects IxdeVoObj
        {
            get
            {
                if (_IxdeVoObj == null) _IxdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _settings);

                return _IxdeVoObj;
            }
        }
        /// <summary>
        /// Only stores the settings; no gateway connection is made until IxdeVoObj is first read.
        /// </summary>
        public TransactionProcessor(IEnumerable<SettingsValue> settingValues)
        {
            _settings = settingValues;
        }

        /// <summary>
        /// Reads the vault's expiry as "MMyy", giving the first day of that month. A blank or
        /// unparsable value, or a missing vault, returns null.
        /// </summary>
        public static DateTime? GetExpDate(StaticObjects IxdeVoObj, string ContactID, string VaultID)
        {
            var Vault = IxdeVoObj.fenrerixCon.GetVault(VaultID);
            if (string.IsNullOrWhiteSpace(Vault?.exp_date)) return null;
            if (DateTime.TryParseExact(Vault.exp_date, "MMyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var expDate))
            {
                return expDate.Year < 2000 ? expDate.AddYears(100) : expDate; // "yy" reads 30-99 as 19xx
            }
            return null;
        }


        public ProcessingResult DoTransaction(ProcessingInput inputData)
        {
            try
            {
                Transaction transaction;
                var result = new ProcessingResult();
                switch (inputData.TranType)
                {
                    case CCTranType.AuthorizeAndCapture:
                        // The order number is TranUID without dashes, the 32-hex-digit form that
                        // TransactionGetter parses back. Without a TranUID it is doc type plus ref
                        // nbr, e.g. "PMT000123".
                        transaction = IxdeVoObj.fenrerixCon.RunTokenCCSale(IxdeVoObj.fenrerixCon.LocationID, inputData.Amount, inputData.CardData.PaymentProfileID, inputData.TranUID?.ToString()?.Replace("-","") ?? $"{inputData.DocumentData.DocType}{inputData.DocumentData.DocRefNbr}");
                        break;
                    case CCTranType.AuthorizeOnly:
                        transaction = IxdeVoObj.fenrerixCon.RunTokenCCAuthorize(IxdeVoObj.fenrerixCon.LocationID, inputData.Amount, inputData.CardData.PaymentProfileID, inputData.TranUID?.ToString()?.Replace("-", "") ?? $"{inputData.DocumentData.DocType}{inputData.DocumentData.DocRefNbr}");
                        break;
                    case CCTranType.CaptureOnly:
                        // CaptureOnly sends the same sale call as AuthorizeAndCapture.
                        transaction = IxdeVoObj.fenrerixCon.RunTokenCCSale(IxdeVoObj.fenrerixCon.LocationID, inputData.Amount, inputData.CardData.PaymentProfileID, inputData.TranUID?.ToString()?.Replace("-","") ?? $"{inputData.DocumentData.DocType}{inputData.DocumentData.DocRefNbr}");
                        break;
                    case CCTranType.Credit:
                        // With no original transaction id, the refund goes to the saved card;
                        // otherwise the earlier card transaction is refunded by its id.
                        if (string.IsNullOrWhiteSpace(inputData.OrigTranID))
                            transaction = IxdeVoObj.fenrerixCon.RunTokenCCRefund(IxdeVoObj.fenrerixCon.LocationID, inputData.Amount, inputData.CardData.PaymentProfileID, inputData.TranUID?.ToString()?.Replace("-","") ?? $"{inputData.DocumentData.DocType}{inputData.DocumentData.DocRefNbr}");
                        else
                            transaction = IxdeVoObj.fenrerixCon.RunRefund("cc", inputData.OrigTranID, inputData.Amount);
                        break;
                    case CCTranType.PriorAuthorizedCapture:
                        PXTrace.WriteInformation("OrigRefNbr:" + inputData.OrigTranID);
                        // Captures an earlier authorization, identified by its gateway id.
                        transaction = IxdeVoObj.fenrerixCon.RunCCCapture(inputData.OrigTranID, inputData.Amount);
                        break;
                    case CCTranType.Void:
                        transaction = IxdeVoObj.fenrerixCon.RunCCVoid(inputData.OrigTranID);
                        break;
                    case CCTranType.VoidOrCredit:
                        // Tries a void first; any reply not marked Voided, a null reply included,
                        // leads to a refund. A refund not marked Refunded throws, and the catch
                        // below traces and rethrows it.
                        transaction = IxdeVoObj.fenrerixCon.RunCCVoid(inputData.OrigTranID);
                        if (transaction?.status_id != (int)Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Voided)
                        {
                            transaction = IxdeVoObj.fenrerixCon.RunRefund("cc", inputData.OrigTranID, inputData.Amount);

                            if (transaction?.status_id != (int)Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Refunded)
                            {
                                throw new CCProcessingException("Unable to Void or Refund");
                            }
                        }
                        break;
                    default:
                        // Unsupported types get no gateway call and end up with response code "E".
                        transaction = null;
                        break;
                }

                // Set only for a Failed status. The exception is thrown after the reply fields are
                // copied, so a failed call raises an error instead of returning its "E" result,
                // while a decline returns normally with "D".
                PXException ex = null;
                if (transaction != null)
                {
                    PXTrace.WriteInformation(transaction.verbiage);
                    switch ((Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID)transaction.status_id)
                    {
                        case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Declined:
                            result.ResponseCode = "D";
                            break;
                        case Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID.Failed:
                            result.ResponseCode = "E";
                            ex = new PXException("Error");
                            PXTrace.WriteInformation("ErrorCode: " + IxdeVoObj.fenrerixCon.LastErrorCode);
                            PXTrace.WriteInformation("Error Message: " + IxdeVoObj.fenrerixCon.LastErrorMessage);
                            break;
                        default:
                            // Every status other than Declined and Failed, Voided and Refunded
                            // included, counts as approved. The auth code is copied only when it
                            // is not blank.
                            result.TransactionNumber = transaction.id;
                            if (!string.IsNullOrWhiteSpace(transaction.auth_code))
                                result.AuthorizationNbr = transaction.auth_code;
                            result.ResponseCode = "A";
                            break;
                    }

                    result.ResponseText = transaction.verbiage;
                    result.ResponseReasonCode = transaction.transaction_code;
                    result.ResponseReasonText = transaction.response_message;
                    // A null CVV answer leaves the verification status unset, and an unrecognized
                    // code gives Unknown.
                    if (transaction.cvv_response != null)
                    {
                        switch (transaction.cvv_response)
                        {
                            case "M":
                                result.CcvVerificatonStatus = CcvVerificationStatus.Match;
                                break;
                            case "N":
                                result.CcvVerificatonStatus = CcvVerificationStatus.NotMatch;
                                break;
                            case "P":
                                result.CcvVerificatonStatus = CcvVerificationStatus.NotProcessed;
                                break;
                            case "S":
                                result.CcvVerificatonStatus = CcvVerificationStatus.ShouldHaveBeenPresent;
                                break;
                            case "U":
                                result.CcvVerificatonStatus = CcvVerificationStatus.IssuerUnableToProcessRequest;
                                break;
                            default:
                                result.CcvVerificatonStatus = CcvVerificationStatus.Unknown;
                                break;
                        }
                    }
                }
                else
                {
                    //There is an error
                    result.ResponseCode = "E";
                    // A null reply returns a result with code "E" instead of throwing, after the
                    // connection's last error is traced.
                    PXTrace.WriteInformation("ErrorCode: " + IxdeVoObj.fenrerixCon.LastErrorCode);
                    PXTrace.WriteInformation("Error Message: " + IxdeVoObj.fenrerixCon.LastErrorMessage);
                }

                if (ex != null) throw ex;

                return result;
            }
            catch (CCProcessingException ex)
            {
                // Both handlers trace the error and rethrow with "throw;", which keeps the
                // original stack trace; the PXException raised above is handled by the second one.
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
