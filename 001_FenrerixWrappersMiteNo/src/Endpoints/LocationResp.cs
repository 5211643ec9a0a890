/*
 * Envelope for one Location that, unlike the other single-item envelopes, also carries meta beside
 * errors.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class LocationResp
    {
        public Location location { get; set; }
        public Meta meta { get; set; }
        public Errors errors { get; set; }
    }
}
