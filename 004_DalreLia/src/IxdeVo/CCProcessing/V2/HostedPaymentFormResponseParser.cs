/*
 * Turns the hosted form's reply into the transaction ID that is recorded for the payment. The
 * input is URL-token-encoded JSON, and each field is read from a fresh decode of that input. The
 * Token field is split on hyphens: segments 1 and 2 are joined with "~" to form the profile ID,
 * and segment 3 starts the result. The result joins segment 3, Type, Amount, profile ID, DocType,
 * DocRefNbr and TranUID with hyphens; for example, token "a-b-c-d" gives a profile ID of "b~c" and
 * a TranID beginning "d-".
 */
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using DalreLia.CCProcessing.V2;
using System.Collections.Generic;
using System.Security.Policy;
using System.Web;
using System;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using IxdeVo.CCProcessing.V2;

namespace IxdeVo.CCProcessing.V2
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
            string cType, amount, paymentProfileId, docType, docRefNbr, uid;
            JToken token = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)))["Token"];

            // The token needs at least four hyphen-separated segments; with fewer, the index reads
            // below throw.
            string[] data = token.ToString().Split('-');

            // Type and Amount fall back to empty strings when missing. DocType, DocRefNbr and
            // TranUID have no fallback, so a missing key makes ToString throw.
            cType = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)))["Type"]?.ToString() ?? "";
            amount = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)))["Amount"]?.ToString() ?? "";
            paymentProfileId = string.Format("{0}~{1}", data[1], data[2]);
            docType = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)))["DocType"].ToString();
            docRefNbr = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)))["DocRefNbr"].ToString();
            uid = JObject.Parse(System.Text.Encoding.Default.GetString(HttpServerUtility.UrlTokenDecode(input)))["TranUID"].ToString();
            
            return new HostedFormResponse()
            {
                 TranID = string.Format("{0}-{1}-{2}-{3}-{4}-{5}-{6}"
                                                    ,data[3], cType, amount, paymentProfileId, docType, docRefNbr, uid)
            };
        }
    }
}
