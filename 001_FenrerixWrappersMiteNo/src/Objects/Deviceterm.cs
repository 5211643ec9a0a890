/*
 * Represents a device terminal bound to a location and terminal id, with an optional Signature and
 * links; the int? members stay null when the payload omits them.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Deviceterm
    {
        public string id { get; set; }
        public string location_id { get; set; }
        public string terminal_id { get; set; }
        public int? require_signature { get; set; }
        public int? reason_code_id { get; set; }
        public string device_term_api_id { get; set; }
        public int? created_ts { get; set; }
        public string created_user_id { get; set; }
        public Signature signature { get; set; }
        public Links _links { get; set; }
    }
}
