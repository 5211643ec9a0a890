/*
 * Envelope holding one Contact and the Errors map for that exchange.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class ContactReqResp
    {
        public Contact contact { get; set; }
        public Errors errors { get; set; }
    }
}
