/*
 * Maps the response code that TransactionProcessor writes into a ProcessingResult back to a
 * status: "301" or "D" give Declined, an empty string, "0" or "E" give Error, and every other
 * code, "A" and null included, gives Approved.
 */
using System.Collections.Generic;
using PX.CCProcessingBase.Interfaces.V2;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    public class TranStatusGetter : ICCTranStatusGetter
    {
        public TranStatusGetter(IEnumerable<SettingsValue> settings)
        {
        }
        public CCTranStatus GetTranStatus(ProcessingResult result)
        {
            var status = CCTranStatus.Error;
            if (result.ResponseCode == "301" || result.ResponseCode == "D")
                status = CCTranStatus.Declined;
            else if (result.ResponseCode == "" || result.ResponseCode == "0" || result.ResponseCode == "E")
                status = CCTranStatus.Error;
            else if (result.ResponseCode == "A")
                status = CCTranStatus.Approved;
            else status = CCTranStatus.Approved;
            return status;
        }
    }
}
