/*
 * Decodes the hosted form's reply: the input is URL-token Base64 of JSON text, read with the
 * system default encoding.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.Script.Serialization;
using PX.CCProcessingBase;
using PX.CCProcessingBase.Interfaces.V2;
using PX.CCProcessingBase.Json;
using PX.CCProcessingBase.Common;
using Newtonsoft.Json.Linq;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class HostedPaymentFormResponseParser : ICCHostedPaymentFormResponseParser
    {
        private readonly IEnumerable<SettingsValue> settingValues;

        public HostedPaymentFormResponseParser(IEnumerable<SettingsValue> settingValues)
        {
            this.settingValues = settingValues;
        }

        public HostedFormResponse Parse(string input)
        {
            JObject json = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)));
            // The token is split on '|'. Part 1 gives the customer profile ID and part 3 the
            // transaction ID, so a token with fewer than four parts throws.
            var tokens = json["Token"].ToString().Split(new char[] { '|' });
            string TranID = tokens[3];
            // Type and Amount fall back to empty text when missing, but a missing DocType,
            // DocRefNbr or TranUID throws.
            string type = json["Type"]?.ToString() ?? "";
            string amount = json["Amount"]?.ToString() ?? "";
            string CustomerCCPID = tokens[1];
            string docType = json["DocType"].ToString();
            string docRefNbr = json["DocRefNbr"].ToString();
            string tranUID = json["TranUID"].ToString();

            var formResponse = new HostedFormResponse();
            // Packs seven fields into TranID. For the token "a|b|c|d" it starts "d|" and carries
            // "b" as its fourth field.
            formResponse.TranID = $"{TranID}|{type}|{amount}|{CustomerCCPID}|{docType}|{docRefNbr}|{tranUID}";
            return formResponse;
        }
    }
}
