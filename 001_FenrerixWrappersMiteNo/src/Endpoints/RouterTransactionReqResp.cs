/*
 * Envelope pairing one Routertransaction with the Errors map of the exchange.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class RouterTransactionReqResp
    {
        public Routertransaction routertransaction { get; set; }
        public Errors errors { get; set; }
    }
}
