/*
 * Envelope pairing one Transaction with the Errors map of the exchange.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class TransactionReqResp
    {
        public Transaction transaction { get; set; }
        public Errors errors { get; set; }
    }
}
