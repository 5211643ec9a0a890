/*
 * Runs a payment on a physical terminal, found by matching TerminalID to a stored terminal HSN,
 * through one of two terminal clients held on the shared StaticObjects. The Bolt path connects to
 * the device and sets its clock. It then sends the amount with display and prompt options from the
 * processing center's card-present extension, and it clears and disconnects the device whether or
 * not the payment succeeded. The Fenrerix path chooses refund, sale or authorize from the document
 * type and transaction type. Both paths swallow exceptions and return null when anything throws.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using Fenrerix.Wrappers.MiteNo;
using Fenrerix.Wrappers.MiteNo.Objects;
using PX.CCProcessingBase;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using IxdeVo.Wrappers.CardConnectApi.Bolt;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt.IxdeVoFeatures;
using CardConnect = IxdeVo.Wrappers.CardConnectApi.CardConnect.CardConnect;


namespace DalreLia.OtherClasses
{
    /// <summary>
    /// Runs card-present payments on store terminals through either the Bolt or the Fenrerix terminal
    /// service.
    /// </summary>
    public static class CardPresent
    {
        /// <summary>
        /// The setting name is matched ignoring case, so "MerchantId" also matches; the first match
        /// wins.
        /// </summary>
        private static string MerchantId(PXGraph graph, string ProcessingCenterID)
        {
            // Throws when the processing center has no MERCHANTID setting, since the lookup then returns null.
            return VCPCCProcessingCenter.Settings(graph, ProcessingCenterID).FirstOrDefault(s => s.DetailID.ToUpper() == "MERCHANTID").Value;
        }

        public static authCardResponse processCardPresentCardConnect(StaticObjects IxdeVoObject, string ProcessingCenterID, string TerminalID, string TranUID, string DocType, string RefNbr, bool Tokenize, CCTranType TranType,
            decimal Amount)
        {
            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            var boltObj = IxdeVoObject.bolt;

            // When no terminal has this HSN, the record is null, the first use below throws, and
            // the method returns null.
            VCPBoltTerminal boltTerminal = PXSelect<VCPBoltTerminal, Where<VCPBoltTerminal.hsn, Equal<Required<VCPBoltTerminal.hsn>>>>.Select(graph, TerminalID);

            authCardResponse response = null;
            try
            {
                // The Bolt client takes its merchant from the terminal record, while authCard
                // below gets the processing center's MERCHANTID setting.
                boltObj.MerchantId = boltTerminal.MerchantId;
                boltObj.SelectedHSN = TerminalID;
                boltObj.Connect(force: true);
                boltObj.SetDateTime(DateTime.Now);
                // The invoice ID joins type and number with a hyphen, e.g. "INV-000123".
                boltObj.UserFields.Add("invoiceid", $"{DocType}-{RefNbr}");
                Dictionary<string, string> userData = new Dictionary<string, string>() { { "orderid", TranUID } };

                var procCenter = VCPCCProcessingCenter.PK.Find(graph, ProcessingCenterID);
                // Only AuthorizeAndCapture captures; every other type authorizes only.
                bool capture = TranType == CCTranType.AuthorizeAndCapture;

                var procCenterCP = procCenter != null ? PXCache<CCProcessingCenter>.GetExtension<VCPCCProcessingCenterCP>(procCenter) : null;

                // Unset options default to signature, amount display and amount confirmation on,
                // and PIN, beep and AVS off.
                var add_sig  = procCenterCP.UsrIncludeSig ?? true;
                var add_amt = procCenterCP.UsrIncludeAmountDisplay ?? true;
                var add_pin = procCenterCP.UsrIncludePIN ?? false;
                var add_beep = procCenterCP.UsrBeep ?? false;
                // A blank AID falls back to "credit". Any other value must spell a DebitAID member
                // exactly, or Enum.Parse throws and null is returned.
                var aid = (Bolt.DebitAID) Enum.Parse(typeof(Bolt.DebitAID), procCenterCP.UsrAid.Coalesce("credit"));
                var add_avs = procCenterCP.UsrIncludeAVS ?? false;
                var confirm_amt = procCenterCP.UsrConfirmAmount ?? true;

                // Convert.ToInt32 rounds to the nearest cent, halves to even, rather than
                // truncating: 12.355 becomes 1236 and 12.345 becomes 1234. REF and RCS documents
                // send the amount negated, e.g. 12.50 becomes -1250.
                response = boltObj.authCard(Convert.ToInt32(Amount * 100 * (DocType == "REF" || DocType == "RCS" ? -1 : 1)), add_sig, add_amt, add_pin, add_beep, aid, add_avs,
                    capture, userData, MerchantId(graph, ProcessingCenterID), confirm_amt);
            }
            catch
            {
            }
            finally
            {
                boltObj.ClearDisplay();
                boltObj.Disconnect();
            }
            return response;
        }

        /// <summary>
        /// Returns the terminal service's transaction, or null when anything throws.
        /// </summary>
        public static Routertransaction processCardPresentFenrerixConnect(StaticObjects IxdeVoObject, string ProcessingCenterID, string TerminalID, string ContactID, string TranUID, string DocType, string RefNbr, bool Tokenize, CCTranType TranType,
           decimal Amount)
        {
            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            var fenrerixCon = IxdeVoObject.fenrerixCon;

            VCPBoltTerminal boltTerminal = PXSelect<VCPBoltTerminal, Where<VCPBoltTerminal.hsn, Equal<Required<VCPBoltTerminal.hsn>>>>.Select(graph, TerminalID);

            Routertransaction response = null;
            try
            {

                // REF and RCS documents always refund, whatever the transaction type; the amount
                // goes as a decimal, not in minor units.
                if (DocType == "REF" || DocType == "RCS")
                {
                    // The transaction UID is sent with its hyphens removed; a null UID throws and
                    // the method returns null.
                    response = fenrerixCon.RunTerminalCCRefund(fenrerixCon.LocationID, ContactID, Amount, boltTerminal.Hsn,  TranUID.Replace("-", ""));
                }
                else
                {
                    if (TranType == CCTranType.AuthorizeAndCapture)
                        response = fenrerixCon.RunTerminalCCSale(fenrerixCon.LocationID, ContactID, Amount, boltTerminal.Hsn, TranUID.Replace("-", ""));
                    else
                        response = fenrerixCon.RunTerminalCCAuthorize(fenrerixCon.LocationID, ContactID, Amount, boltTerminal.Hsn, TranUID.Replace("-", ""));
                }
            }
            catch
            {
            }
            finally
            {
            }
            return response;
        }
    }
}
