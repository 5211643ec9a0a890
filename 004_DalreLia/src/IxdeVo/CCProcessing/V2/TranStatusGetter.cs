using System.Collections.Generic;
using PX.CCProcessingBase.Interfaces.V2;

namespace IxdeVo.CCProcessing.V2
{
    public class TranStatusGetter : ICCTranStatusGetter
    {
        public TranStatusGetter(IEnumerable<SettingsValue> settings)
        {
        }

        /// <summary>
        /// Response code A means approved, C means held for review, and any other code,
        /// including D and null, means declined.
        /// </summary>
        public CCTranStatus GetTranStatus(ProcessingResult result)
        {
            switch (result.ResponseCode)
            {
                case "A":
                    return CCTranStatus.Approved;
                case "C":
                    return CCTranStatus.HeldForReview;
                default:
                    return CCTranStatus.Declined;
            }
        }
    }
}
