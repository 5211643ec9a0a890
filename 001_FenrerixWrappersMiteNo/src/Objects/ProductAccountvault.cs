/*
 * Describes an account vault product tied to a location and a billing location; active is an int
 * flag and modified_ts is nullable, unlike created_ts.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class ProductAccountvault
    {
        public string id { get; set; }
        public string title { get; set; }
        public string location_id { get; set; }
        public string created_user_id { get; set; }
        public string modified_user_id { get; set; }
        public string billing_location_id { get; set; }
        public int created_ts { get; set; }
        public int? modified_ts { get; set; }
        public int active { get; set; }
        public Links _links { get; set; }
    }
}
