/*
 * Holds a signature string linked to some resource by resource and resource_id, with nullable
 * timestamps and links.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;
using Fenrerix.Wrappers.MiteNo.Endpoints;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Signature
    {
        public string id { get; set; }
        public string resource_id { get; set; }
        public string resource { get; set; }
        public string signature { get; set; }
        public int? created_ts { get; set; }
        public int? modified_ts { get; set; }
        public Links _links { get; set; }
    }
}
