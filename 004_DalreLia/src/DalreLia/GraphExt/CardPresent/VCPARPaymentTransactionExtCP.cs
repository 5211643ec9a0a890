/*
 * Adds card-present refunds to the AR payment screen. The Refund CC Payment action is intercepted
 * and, when a terminal is selected on the payment, a long operation drives the physical terminal
 * through either the CardConnect Bolt wrapper or the Fenrerix client, chosen by the processing
 * center's type name. Both static processing methods build a fresh ARPaymentEntry, send the amount
 * to the terminal and turn the response into a TranRecordData. For captured refunds or cash
 * returns they then link a customer payment profile, record the credit, and either mark the
 * document balanced and release it or flag the transaction and raise the response text.
 * Processing-center settings and the CCPaymentProcessing object are cached lazily on the extension
 * instance, and the static methods reach them through their own graph's copy of this extension.
 */
using PX.API.ContractBased;
using PX.CARDCONNECT.Web.UI;
using PX.CCProcessingBase;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Common;
using PX.Data;
using PX.Data.BQL;
using PX.Data.BQL.Fluent;
using PX.Drawing;
using PX.Objects.AR.CCPaymentProcessing;
using PX.Objects.AR.CCPaymentProcessing.Common;
using PX.Objects.AR.CCPaymentProcessing.Helpers;
using PX.Objects.AR.GraphExtensions;
using PX.Objects.CA;
using PX.Objects.CA.Extensions;
using PX.Objects.CR;
using PX.Objects.Extensions.PaymentTransaction;
using PX.SM;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using IxdeVo.Wrappers.CardConnectApi.Bolt;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using DalreLia.DAC;
using PX.Objects.AR;
using PX.Objects.AP;
using System.Collections;
using PX.Objects.GL;
using Fenrerix.Wrappers.MiteNo.Objects;
using Fenrerix.Wrappers.MiteNo.Constant;
using DalreLia.DAC.CardPresent;
using PX.TM;
using Newtonsoft.Json;
using PX.SM.FileAndBlob.TempExport.Descriptor;
using DalreLia.OtherClasses;
using static DalreLia.DACExt.VCPFeatureSetExtensions;
using DalreLia.DACExt.CardPresent;
using Fenrerix.Wrappers.MiteNo;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Objects.AR.GraphExtensions.CreditCardHolderDetails;
using PX.Data.SQLTree;
using DalreLia.Scopes;
using PX.Processing;

namespace DalreLia.GraphExt.CardPresent
{
    /// <summary>
    /// Extends the payment-transaction extension of ARPaymentEntry, so Base is the ARPaymentEntry
    /// and its Document view holds the payment being refunded.
    /// </summary>
    public class VCPARPaymentTransactionExtCP : PXGraphExtension<ARPaymentEntryPaymentTransaction, ARPaymentEntry>
    {
        /// <summary>
        /// Processing-center detail rows cached by Settings for the life of this extension
        /// instance; the cache is not keyed by center ID.
        /// </summary>
        List<PX.Objects.CA.CCProcessingCenterDetail> _settings;
        /// <summary>
        /// Created on first use by GetPaymentProcessing and then reused, together with the graph it
        /// was built for.
        /// </summary>
        private CCPaymentProcessing paymentProcessing;
        /// <summary>
        /// The framework loads this extension only when the usrIxdeVoCP license is active. Any
        /// exception from the license check is treated as inactive, so a licensing failure hides
        /// the override instead of breaking the screen.
        /// </summary>
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<usrIxdeVoCP>();
            }

            catch { return false; }
        }
        /// <summary>
        /// Signature of the base Refund CC Payment action, passed in by PXOverride so the override
        /// can fall through to it.
        /// </summary>
        public delegate IEnumerable CreditCCPaymentDelegate(PXAdapter adapter);
        /// <summary>
        /// Replaces the base action. Checks run in a fixed order: the document must be saved (a
        /// null row or a RefNbr of &lt;NEW&gt; fails), and the amount must be non-zero. After that,
        /// either the terminal path or the stored-card path is taken.
        /// </summary>
        [PXOverride]
        [PXButton(CommitChanges = true)]
        [PXUIField(DisplayName = "Refund CC Payment")]
        public IEnumerable CreditCCPayment(PXAdapter adapter, CreditCCPaymentDelegate baseMethod)
        {
            var row = Base.Document.Current;
            if ((row?.RefNbr ?? "<NEW>").Trim() != "<NEW>")
            {
                if (row.CuryOrigDocAmt != 0)
                {
                    // A blank external reference is set to Refund on the current row. The value
                    // stays in the cache and is written by the save that follows on the terminal
                    // path.
                    if (string.IsNullOrWhiteSpace(row.ExtRefNbr))
                    {
                        row.ExtRefNbr = "Refund";
                    }
                    // Captured before saving so the long operation can restore the cash account if
                    // the saved row comes back without one.
                    var CashAccountID = row.CashAccountID;
                    VCPARPaymentCP rowCP = PXCache<ARPayment>.GetExtension<VCPARPaymentCP>(row);
                    var pc = VCPCCProcessingCenter.PK.Find(Base, row.ProcessingCenterID);
                    // The newest customer processing-center record (highest instanceID) for this
                    // customer and center. Its CustomerCCPID is passed to the Fenrerix path as the
                    // contact ID, and null is passed when no record exists.
                    CustomerProcessingCenterID ccpid = SelectFrom<CustomerProcessingCenterID>.
                                    Where<
                                        CustomerProcessingCenterID.bAccountID.IsEqual<
                                            @P.AsInt>.
                                        And<CustomerProcessingCenterID.cCProcessingCenterID.IsEqual<
                                            @P.AsString>
                                        >
                                    >.
                                    OrderBy<CustomerProcessingCenterID.instanceID.Desc>.
                                    View.
                                    Select(Base, row.CustomerID, row.ProcessingCenterID);
                    // A blank terminal or the value xxx means no terminal is chosen. The
                    // approved-refund path writes xxx back after success, so a processed document
                    // drops to the stored-card path on the next click.
                    if (!string.IsNullOrWhiteSpace(rowCP.UsrSelectedTerminal) && rowCP.UsrSelectedTerminal != "xxx")
                    {
                        // hack to make sure processCardPresentCardConnect uses last amount entered
                        Base.Save.Press();
                        // The terminal call runs in the background, with row and CashAccountID
                        // captured by the closure. The processing type name decides which static
                        // method runs, and both receive capture = true.
                        PXLongOperation.StartOperation(Base, delegate ()
                        {
                            if (pc.ProcessingTypeName.Contains("CardConnect")) processCardPresentCardConnect(row, CashAccountID, true);
                            if (pc.ProcessingTypeName.Contains("FenrerixConnect")) processCardPresentFenrerixConnect(row, CashAccountID, true, ccpid?.CustomerCCPID);
                        }
                        );
                        // Returns the current document right away so the screen stays on it while
                        // the long operation runs; the base action is not called on this path.
                        var r = new List<ARPayment>();
                        r.Add(Base.Document.Current);
                        return r;
                    }
                    else
                    {
                        // Without a terminal, a PMInstanceID of 0 means no stored card is chosen,
                        // so the base refund cannot run.
                        if (row.PMInstanceID == 0)
                        {
                            throw new PXException(Descriptor.Messages.SelectCard);
                        }
                    }
                }
                else
                {
                    throw new PXException(Descriptor.Messages.ZeroDollarError);
                }
            }
            else
            {
                throw new PXException(Descriptor.Messages.SaveOrder);
            }
            // Reached only when no terminal is selected and a stored card exists. It falls through
            // to the base action, or to the adapter's records when no base delegate is given.
            return (baseMethod != null) ? baseMethod(adapter) : adapter.Get();
        }
        /// <summary>
        /// Loads all detail rows of a processing center. The list is reloaded only while it is null
        /// or empty, so after the first successful load, calls with a different ID return the first
        /// center's rows.
        /// </summary>
        public List<PX.Objects.CA.CCProcessingCenterDetail> Settings(string ProcessingCenterID)
        {

            if (_settings == null || _settings.Count == 0)
                _settings = new PXSelect<PX.Objects.CA.CCProcessingCenterDetail,
                    Where<PX.Objects.CA.CCProcessingCenterDetail.processingCenterID,
                        Equal<Required<PX.Objects.CA.CCProcessingCenterDetail.processingCenterID>>>>(Base).
                    Select(ProcessingCenterID).RowCast<PX.Objects.CA.CCProcessingCenterDetail>().ToList();
            return _settings;
        }

        /// <summary>
        /// Detail IDs are matched case-insensitively by upper-casing. If no row matches,
        /// FirstOrDefault returns null and reading Value throws; BoltUrl and MerchantId follow the
        /// same pattern.
        /// </summary>
        public string AuthKey(string ProcessingCenterID)
        {
            return Settings(ProcessingCenterID).FirstOrDefault(s => s.DetailID.ToUpper() == "AUTHKEY").Value;
        }
        public string BoltUrl(string ProcessingCenterID)
        {
            return Settings(ProcessingCenterID).FirstOrDefault(s => s.DetailID.ToUpper() == "BOLTURL").Value;
        }
        public string MerchantId(string ProcessingCenterID)
        {
            return Settings(ProcessingCenterID).FirstOrDefault(s => s.DetailID.ToUpper() == "MERCHANTID").Value;
        }
        /// <summary>
        /// Static so it can run inside PXLongOperation without holding the calling graph. It builds
        /// its own ARPaymentEntry and reaches the instance helpers through that graph's copy of
        /// this extension.
        /// </summary>
        public static void processCardPresentCardConnect(ARPayment row, int? CashAccountID, bool capture)
        {
            ARPaymentEntry graph = PXGraph.CreateInstance<ARPaymentEntry>();
            var extGraph = graph.GetExtension<VCPARPaymentTransactionExtCP>();
            graph.Document.Current = row;
            if (row != null)
            {
                VCPARPaymentCP rowCP = PXCache<ARPayment>.GetExtension<VCPARPaymentCP>(row);
                // The Bolt endpoint comes from the center's BOLTURL detail. The terminal row is
                // looked up by its HSN, which is what UsrSelectedTerminal holds.
                Bolt wrapper = new Bolt(extGraph.BoltUrl(row.ProcessingCenterID));
                var boltTerminal = (VCPBoltTerminal)PXSelect<VCPBoltTerminal, Where<VCPBoltTerminal.hsn, Equal<Required<VCPBoltTerminal.hsn>>>>.Select(graph, rowCP.UsrSelectedTerminal);
                authCardResponse r = null;
                try
                {
                    wrapper.AuthKey = extGraph.AuthKey(row.ProcessingCenterID);
                    wrapper.MerchantId = boltTerminal.MerchantId;
                    wrapper.SelectedHSN = rowCP.UsrSelectedTerminal;
                    // Connect, clock sync and the auth call share one try block, so the finally
                    // block clears the terminal display and disconnects whether the call succeeds
                    // or throws. Any exception is rethrown as a PXException carrying only its
                    // message.
                    wrapper.Connect(true);
                    wrapper.SetDateTime(DateTime.Now);
                    // The invoiceid option sends the payment's RefNbr along with the request.
                    Dictionary<string, string> extendedOptions = new Dictionary<string, string>() {
                            { "invoiceid", row.RefNbr},
                        };
                    CCProcessingCenter processingCenter = SelectFrom<CCProcessingCenter>.Where<CCProcessingCenter.processingCenterID.IsEqual<@P.AsString>>.
                        View.
                        Select(graph, row.ProcessingCenterID);
                    var proccenterCP = processingCenter?.GetExtension<VCPCCProcessingCenterCP>();
                    // The amount is sent in cents and negated for refunds and cash returns: a
                    // 12.34 refund becomes -1234. Unset center options fall back to defaults here
                    // (signature, amount display and confirm on; PIN, beep and AVS off), and a
                    // blank AID becomes credit before being parsed as Bolt.DebitAID. The merchant
                    // ID argument comes from the center settings, not from the terminal row used
                    // above.
                    r = wrapper.authCard(Convert.ToInt32(((row.CuryOrigDocAmt ?? 0) * 100) * ((row.DocType == ARDocType.Refund || row.DocType == ARDocType.CashReturn) ? -1 : 1)), proccenterCP.UsrIncludeSig ?? true, proccenterCP.UsrIncludeAmountDisplay ?? true, proccenterCP.UsrIncludePIN ?? false, proccenterCP.UsrBeep ?? false, (Bolt.DebitAID)Enum.Parse(typeof(Bolt.DebitAID), proccenterCP.UsrAid.Coalesce("credit")), proccenterCP.UsrIncludeAVS ?? false, capture, extendedOptions, extGraph.MerchantId(row.ProcessingCenterID), proccenterCP.UsrConfirmAmount ?? true);
                }
                catch (Exception ex) { throw new PXException(ex.Message); }
                finally
                {
                    wrapper.ClearDisplay();
                    wrapper.Disconnect();
                }
                // A null response is possible only if authCard returned null, since any exception
                // has already left the method.
                if (r != null)
                {
                    var paymentMethodID = row.PaymentMethodID;
                    var pg = PXGraph.CreateInstance<CCPaymentProcessingGraph>();
                    // Builds the record later passed to RecordCredit, with the expiration set 30
                    // days after now.
                    var tran = new TranRecordData
                    {
                        TransactionDate = DateTime.Now,
                        ExternalTranId = r.retref,
                        ExpirationDate = DateTime.Now.AddDays(30),
                        ProcessingCenterId = row.ProcessingCenterID,
                        AuthCode = r.authcode,
                        CvvVerificationCode = r.cvvresp,
                        ResponseText = r.resptext,
                    };
                    // The terminal reports the amount as text. It is parsed culture-independently
                    // and stored as a positive value, so -12.34 becomes 12.34; a blank amount
                    // leaves tran.Amount unset.
                    if (!string.IsNullOrWhiteSpace(r.amount))
                    {
                        tran.Amount = Math.Abs(decimal.Parse(r.amount, System.Globalization.CultureInfo.InvariantCulture));
                    }
                    // Status code A maps to APR and C to DEC; any other code, including null, maps
                    // to ERR.
                    switch (r.respstat)
                    {
                        case "A": tran.TranStatus = "APR"; break;
                        case "C": tran.TranStatus = "DEC"; break;
                        default: tran.TranStatus = "ERR"; break;
                    }
                    if (paymentMethodID != row.PaymentMethodID)
                        row.PaymentMethodID = paymentMethodID;
                    // A zero PMInstanceID is cleared to null before the update, and a missing cash
                    // account is restored from the value captured in CreditCCPayment.
                    if (row.PMInstanceID == 0)
                        row.PMInstanceID = null;
                    if (!row.CashAccountID.HasValue)
                        row.CashAccountID = CashAccountID;
                    // The row is pushed through the graph's cache and saved before any credit is
                    // recorded, so later steps read the persisted document.
                    row = graph.Document.Update(row);
                    graph.Actions.PressSave();
                    var TransactionGraph = graph.GetExtension<ARPaymentEntryPaymentTransaction>();
                    // ExtRefNbr is cleared only on the local row. On the approved-refund path, the
                    // database value is overwritten with the external transaction ID below.
                    row.ExtRefNbr = "";
                    // Only captured refunds and cash returns go further. A sale, or a call with
                    // capture false, just saves the document at the end without recording a
                    // transaction.
                    if (capture)
                    {
                        if (row.DocType == ARDocType.Refund || row.DocType == ARDocType.CashReturn)
                        {

                            // Reads the transaction back from the processing center by its retref.
                            // The call goes through this graph's own instance of the extension, so
                            // the cached CCPaymentProcessing is bound to graph.
                            var transaction = TransactionGraph.Base.GetExtension<VCPARPaymentTransactionExtCP>().GetTranDetails(graph, tran.ExternalTranId, row.ProcessingCenterID);
                            // The most recently created customer payment method for this customer
                            // and center supplies an existing CustomerCCPID, so a new profile
                            // attaches to that customer profile when one exists.
                            var profileSelect = new PXSelectReadonly<CustomerPaymentMethod, Where<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>, And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>>>,
                                                                OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>(graph);
                            var newPM = new CustomerPaymentMethod
                            {
                                BAccountID = row.CustomerID,
                                CCProcessingCenterID = row.ProcessingCenterID,
                                PaymentMethodID = row.PaymentMethodID,
                                IsActive = true,
                                CashAccountID = row.CashAccountID
                            };
                            var pm = profileSelect.Select(row.CustomerID, row.ProcessingCenterID).RowCast<CustomerPaymentMethod>().FirstOrDefault();
                            if (pm != null)
                                newPM.CustomerCCPID = pm.CustomerCCPID;
                            // The temporary payment method lives in a separate cache view. The
                            // finally block clears that cache, so the inserted row is discarded
                            // whether profile creation succeeds or fails and is not written by
                            // later saves.
                            var cc_pm = new PXSelect<CustomerPaymentMethod>(graph);
                            TranProfile tranProfile = null;
                            try
                            {
                                cc_pm.Insert(newPM);
                                CCCustomerInformationManagerGraph manager = PXGraph.CreateInstance<CCCustomerInformationManagerGraph>();
                                var adapter = new GenericCCPaymentProfileAdapter<CustomerPaymentMethod>(cc_pm);
                                // The scope is opened with the document's payment method around
                                // the profile lookup and closed right after it.
                                using (new VCPPaymentMethodScope(row.PaymentMethodID))
                                {
                                    tranProfile = manager.GetOrCreatePaymentProfileByTran(graph, adapter, tran.ExternalTranId);
                                }
                                // The profile IDs returned for the transaction are copied onto the
                                // transaction data used by CheckSaveCardOption and
                                // CreateProfileIfNeeded below.
                                transaction.CustomerId = tranProfile.CustomerProfileId;
                                transaction.PaymentId = tranProfile.PaymentProfileId;
                            }
                            finally
                            {
                                cc_pm.Cache.Clear();
                            }
                            var paymentTransaction = TransactionGraph.GetPaymentDoc(row);
                            // For a credit that references an original transaction, the original's
                            // ID is copied into the payment's refTranExtNbr, but only if none is
                            // set yet.
                            if (transaction.TranType == CCTranType.Credit && transaction.RefTranID != null && paymentTransaction.RefTranExtNbr == null)
                            {
                                var payment = TransactionGraph.PaymentDoc.Current;
                                TransactionGraph.PaymentDoc.Cache.SetValue<PX.Objects.Extensions.PaymentTransaction.Payment.refTranExtNbr>(payment, transaction.RefTranID);
                            }
                            // Saves again only for an unreleased payment, so the reference set
                            // above is persisted.
                            if (paymentTransaction.Released == false)
                            {
                                graph.Actions.PressSave();
                            }
                            TransactionGraph.CheckSaveCardOption(transaction);
                            // CreateProfileIfNeeded supplies the PMInstanceID that RecordCredit
                            // and the direct update below use.
                            row.PMInstanceID = TransactionGraph.CreateProfileIfNeeded(transaction);
                            pg.RecordCredit(row, tran);
                            // On approval, the register and payment rows are updated directly in
                            // the database, bypassing graph events. Processing is no longer
                            // pending, status becomes Balanced, the terminal is reset to xxx, the
                            // refund flag is set, the external reference gets the transaction ID,
                            // and a null PMInstanceID is stored as 0. Each trace line is written
                            // only if its update changed a row.
                            if (tran.TranStatus == "APR")
                            {
                                if (PXDatabase.Update<ARRegister>(
                                    (new PXDataFieldParam[]
                                    {
                                        new PXDataFieldAssign<ARRegister.pendingProcessing>(false),
                                        new PXDataFieldAssign<ARRegister.status>(ARDocStatus.Balanced),
                                        new PXDataFieldAssign<VCPARRegisterCP.usrSelectedTerminal>("xxx"),
                                        new PXDataFieldRestrict<ARRegister.docType>(row.DocType),
                                        new PXDataFieldRestrict<ARRegister.refNbr>(row.RefNbr)
                                    })))
                                    PXTrace.WriteInformation("Update ARRegister");
                                if (PXDatabase.Update<ARPayment>(
                                (new PXDataFieldParam[]
                                {
                                new PXDataFieldAssign<ARPayment.isCCRefunded>(true),
                                new PXDataFieldAssign<ARPayment.extRefNbr>(tran.ExternalTranId),
                                new PXDataFieldAssign<ARPayment.pMInstanceID>((row.PMInstanceID ?? 0)),
                                new PXDataFieldRestrict<ARPayment.docType>(row.DocType),
                                new PXDataFieldRestrict<ARPayment.refNbr>(row.RefNbr)
                                })))
                                    PXTrace.WriteInformation("Update ARPayment");
                                // The old graph's cache still holds the pre-update row, so it is
                                // discarded and a new graph reloads the document from the database
                                // before release. Release runs only when the action is enabled,
                                // and the wait keeps the method from returning before release
                                // finishes.
                                graph.Cancel.Press();
                                graph.Clear();
                                graph = PXGraph.CreateInstance<ARPaymentEntry>();
                                graph.Document.Current = ARPayment.PK.Find(graph, row.DocType, row.RefNbr);
                                if (graph.release.GetEnabled())
                                {
                                    graph.release.Press();
                                    PXLongOperation.WaitCompletion(graph);
                                }
                            }
                            else
                            {
                                // A decline or error marks the document, saves it, sets the
                                // processing transaction's status by InnerTranId and deactivates
                                // the document's external transactions. It then raises the
                                // terminal's response text, which ends the long operation with
                                // that message.
                                graph.Document.Current.CCPaymentStateDescr = "Credit Declined";
                                graph.Save.Press();
                                PXTrace.WriteInformation(tran.InnerTranId.ToString());
                                PXDatabase.Update<CCProcTran>(
                                    (new PXDataFieldParam[]
                                    {
                                        new PXDataFieldAssign<CCProcTran.tranStatus>(tran.TranStatus),
                                        new PXDataFieldRestrict<CCProcTran.tranNbr>(tran.InnerTranId)
                                    }));
                                PXDatabase.Update<ExternalTransaction>(
                                    (new PXDataFieldParam[]
                                    {
                                        new PXDataFieldAssign<ExternalTransaction.procStatus>("CDF"),
                                        new PXDataFieldAssign<ExternalTransaction.active>(false),
                                        new PXDataFieldAssign<ExternalTransaction.completed>(false),
                                        new PXDataFieldRestrict<ExternalTransaction.docType>(row.DocType),
                                        new PXDataFieldRestrict<ExternalTransaction.refNbr>(row.RefNbr)
                                    }));
                                throw new PXException(r.resptext);
                            }
                        }
                    }
                    // Final save of the working graph; for the approved refund, this is the new
                    // graph that was just released.
                    graph.Save.Press();
                }
            }
        }

        /// <summary>
        /// Same flow as processCardPresentCardConnect but through the Fenrerix client. ContactID is
        /// the CustomerCCPID chosen in CreditCCPayment and may be null.
        /// </summary>
        public static void processCardPresentFenrerixConnect(ARPayment row, int? CashAccountID, bool capture, string ContactID)
        {
            ARPaymentEntry graph = PXGraph.CreateInstance<ARPaymentEntry>();
            var extGraph = graph.GetExtension<VCPARPaymentTransactionExtCP>();
            graph.Document.Current = row;
            if (row != null)
            {
                VCPARPaymentCP rowCP = PXCache<ARPayment>.GetExtension<VCPARPaymentCP>(row);
                // The client is built from the center's settings values, and the terminal is again
                // found by the selected HSN.
                var ixdeVoObj = StaticObjects.FenrerixConnect_V2_Initialize(graph, VCPCCProcessingCenter.SettingsValues(graph, row.ProcessingCenterID));
                Client fenrerixCon = ixdeVoObj?.fenrerixCon;
                var boltTerminal = (VCPBoltTerminal)PXSelect<VCPBoltTerminal, Where<VCPBoltTerminal.hsn, Equal<Required<VCPBoltTerminal.hsn>>>>.Select(graph, rowCP.UsrSelectedTerminal);
                Routertransaction r = null;
                try
                {
                    CCProcessingCenter processingCenter = SelectFrom<CCProcessingCenter>.
                        Where<CCProcessingCenter.processingCenterID.IsEqual<
                            @P.AsString>>.
                        View.
                        Select(graph, row.ProcessingCenterID);
                    var proccenterCP = processingCenter?.GetExtension<VCPCCProcessingCenterCP>();
                    // Refunds and cash returns call the refund endpoint and every other type calls
                    // the sale endpoint. Both use the positive document amount (0 when unset) and
                    // a new 32-character GUID string without hyphens as the request's reference,
                    // so each call uses a fresh value.
                    if (row.DocType == ARDocType.Refund || row.DocType == ARDocType.CashReturn)
                    {
                        r = fenrerixCon.RunTerminalCCRefund(fenrerixCon.LocationID, ContactID, row.CuryOrigDocAmt ?? 0, boltTerminal.Hsn, Guid.NewGuid().ToString().Replace("-", ""));
                    }
                    else
                    {
                        r = fenrerixCon.RunTerminalCCSale(fenrerixCon.LocationID, ContactID, row.CuryOrigDocAmt ?? 0, boltTerminal.Hsn, Guid.NewGuid().ToString().Replace("-", ""));
                    }
                    // A null result raises the client's last error message, which is caught below
                    // and rethrown as a PXException with the same message. Unlike the Bolt path,
                    // there is no terminal disconnect step.
                    if (r == null) throw new PXException(fenrerixCon.LastErrorMessage);
                }
                catch (Exception ex) { throw new PXException(ex.Message); }
                if (r != null)
                {
                    var paymentMethodID = row.PaymentMethodID;
                    var pg = PXGraph.CreateInstance<CCPaymentProcessingGraph>();
                    // The amount is taken as returned by the client, without the sign handling
                    // used for Bolt.
                    var tran = new TranRecordData
                    {
                        TransactionDate = DateTime.Now,
                        ExternalTranId = r.id,
                        ExpirationDate = DateTime.Now.AddDays(30),
                        ProcessingCenterId = row.ProcessingCenterID,
                        AuthCode = r.auth_code,
                        CvvVerificationCode = r.cvv_response,
                        ResponseText = r.response_message,
                    };
                    tran.Amount = r.transaction_amount;
                    // Failed maps to ERR and Declined to DEC. Every other status, including
                    // unknown values, maps to APR, the opposite default from the Bolt path.
                    switch ((Enums.StatusID)r.status_id)
                    {
                        case Enums.StatusID.Failed: tran.TranStatus = "ERR"; break;
                        case Enums.StatusID.Declined: tran.TranStatus = "DEC"; break;
                        default: tran.TranStatus = "APR"; break;
                    }
                    // From here the steps match the Bolt path: normalize PMInstanceID and the cash
                    // account, update and save, then for captured refunds link a profile and
                    // record the credit.
                    if (paymentMethodID != row.PaymentMethodID)
                        row.PaymentMethodID = paymentMethodID;
                    if (row.PMInstanceID == 0)
                        row.PMInstanceID = null;
                    if (!row.CashAccountID.HasValue)
                        row.CashAccountID = CashAccountID;
                    row = graph.Document.Update(row);
                    graph.Actions.PressSave();
                    var TransactionGraph = graph.GetExtension<ARPaymentEntryPaymentTransaction>();
                    row.ExtRefNbr = "";
                    if (capture)
                    {
                        if (row.DocType == ARDocType.Refund || row.DocType == ARDocType.CashReturn)
                        {

                            // The transaction is read back by the client's transaction id.
                            var transaction = TransactionGraph.Base.GetExtension<VCPARPaymentTransactionExtCP>().GetTranDetails(graph, tran.ExternalTranId, row.ProcessingCenterID);
                            var profileSelect = new PXSelectReadonly<CustomerPaymentMethod, Where<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>, And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>>>,
                                                                OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>(graph);
                            var newPM = new CustomerPaymentMethod
                            {
                                BAccountID = row.CustomerID,
                                CCProcessingCenterID = row.ProcessingCenterID,
                                PaymentMethodID = row.PaymentMethodID,
                                IsActive = true,
                                CashAccountID = row.CashAccountID
                            };
                            var pm = profileSelect.Select(row.CustomerID, row.ProcessingCenterID).RowCast<CustomerPaymentMethod>().FirstOrDefault();
                            if (pm != null)
                                newPM.CustomerCCPID = pm.CustomerCCPID;
                            var cc_pm = new PXSelect<CustomerPaymentMethod>(graph);
                            TranProfile tranProfile = null;
                            try
                            {
                                cc_pm.Insert(newPM);
                                CCCustomerInformationManagerGraph manager = PXGraph.CreateInstance<CCCustomerInformationManagerGraph>();
                                var adapter = new GenericCCPaymentProfileAdapter<CustomerPaymentMethod>(cc_pm);
                                using (new VCPPaymentMethodScope(row.PaymentMethodID))
                                {
                                    tranProfile = manager.GetOrCreatePaymentProfileByTran(graph, adapter, tran.ExternalTranId);
                                }
                                transaction.CustomerId = tranProfile.CustomerProfileId;
                                transaction.PaymentId = tranProfile.PaymentProfileId;
                            }
                            finally
                            {
                                cc_pm.Cache.Clear();
                            }
                            var paymentTransaction = TransactionGraph.GetPaymentDoc(row);
                            if (transaction.TranType == CCTranType.Credit && transaction.RefTranID != null && paymentTransaction.RefTranExtNbr == null)
                            {
                                var payment = TransactionGraph.PaymentDoc.Current;
                                TransactionGraph.PaymentDoc.Cache.SetValue<PX.Objects.Extensions.PaymentTransaction.Payment.refTranExtNbr>(payment, transaction.RefTranID);
                            }
                            if (paymentTransaction.Released == false)
                            {
                                graph.Actions.PressSave();
                            }
                            TransactionGraph.CheckSaveCardOption(transaction);
                            row.PMInstanceID = TransactionGraph.CreateProfileIfNeeded(transaction);
                            pg.RecordCredit(row, tran);
                            // Approval applies the same direct database updates and
                            // reload-then-release sequence as the Bolt path.
                            if (tran.TranStatus == "APR")
                            {
                                if (PXDatabase.Update<ARRegister>(
                                    (new PXDataFieldParam[]
                                    {
                                        new PXDataFieldAssign<ARRegister.pendingProcessing>(false),
                                        new PXDataFieldAssign<ARRegister.status>(ARDocStatus.Balanced),
                                        new PXDataFieldAssign<VCPARRegisterCP.usrSelectedTerminal>("xxx"),
                                        new PXDataFieldRestrict<ARRegister.docType>(row.DocType),
                                        new PXDataFieldRestrict<ARRegister.refNbr>(row.RefNbr)
                                    })))
                                    PXTrace.WriteInformation("Update ARRegister");
                                if (PXDatabase.Update<ARPayment>(
                                (new PXDataFieldParam[]
                                {
                                new PXDataFieldAssign<ARPayment.isCCRefunded>(true),
                                new PXDataFieldAssign<ARPayment.extRefNbr>(tran.ExternalTranId),
                                new PXDataFieldAssign<ARPayment.pMInstanceID>((row.PMInstanceID ?? 0)),
                                new PXDataFieldRestrict<ARPayment.docType>(row.DocType),
                                new PXDataFieldRestrict<ARPayment.refNbr>(row.RefNbr)
                                })))
                                    PXTrace.WriteInformation("Update ARPayment");
                                graph.Cancel.Press();
                                graph.Clear();
                                graph = PXGraph.CreateInstance<ARPaymentEntry>();
                                graph.Document.Current = ARPayment.PK.Find(graph, row.DocType, row.RefNbr);
                                if (graph.release.GetEnabled())
                                {
                                    graph.release.Press();
                                    PXLongOperation.WaitCompletion(graph);
                                }
                            }
                            else
                            {
                                graph.Document.Current.CCPaymentStateDescr = "Credit Declined";
                                graph.Save.Press();
                                PXTrace.WriteInformation(tran.InnerTranId.ToString());
                                PXDatabase.Update<CCProcTran>(
                                    (new PXDataFieldParam[]
                                    {
                                        new PXDataFieldAssign<CCProcTran.tranStatus>(tran.TranStatus),
                                        new PXDataFieldRestrict<CCProcTran.tranNbr>(tran.InnerTranId)
                                    }));
                                PXDatabase.Update<ExternalTransaction>(
                                    (new PXDataFieldParam[]
                                    {
                                        new PXDataFieldAssign<ExternalTransaction.procStatus>("CDF"),
                                        new PXDataFieldAssign<ExternalTransaction.active>(false),
                                        new PXDataFieldAssign<ExternalTransaction.completed>(false),
                                        new PXDataFieldRestrict<ExternalTransaction.docType>(row.DocType),
                                        new PXDataFieldRestrict<ExternalTransaction.refNbr>(row.RefNbr)
                                    }));
                                // Raises the client's response message after marking the
                                // transaction, ending the long operation with that text.
                                throw new PXException(r.response_message);
                            }
                        }
                    }
                    // Saves whichever graph is current, as in the Bolt path.
                    graph.Save.Press();
                }
            }
        }
        /// <summary>
        /// Lazily created and bound to the graph of the first call; later calls with another graph
        /// reuse that first instance. Virtual so further extensions can supply a different
        /// processor.
        /// </summary>
        public virtual CCPaymentProcessing GetPaymentProcessing(PXGraph graph)
        {
            if (paymentProcessing == null)
            {
                paymentProcessing = new CCPaymentProcessing(graph);
            }
            return paymentProcessing;
        }
        /// <summary>
        /// Asks the processing center for a transaction by its external ID. Both refund paths use
        /// it to get the type, reference and profile fields.
        /// </summary>
        protected TransactionData GetTranDetails(PXGraph graph, string transactionId, string ProcessingCenterID)
        {
            return GetPaymentProcessing(graph).GetTransactionById(transactionId, ProcessingCenterID);
        }
    }
}
