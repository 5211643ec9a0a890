/*
 * Describes a recurring product tied to a location and billing location, with notification and
 * full-payment settings kept as int flags.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class ProductRecurring
    {
        public string id { get; set; }
        public string title { get; set; }
        public string location_id { get; set; }
        public string created_user_id { get; set; }
        public string modified_user_id { get; set; }
        public string billing_location_id { get; set; }
        public int created_ts { get; set; }
        /// <summary>
        /// modified_ts is a non-nullable int here, so a missing value reads as 0 rather than null
        /// as in ProductAccountvault.
        /// </summary>
        public int modified_ts { get; set; }
        public int send_declined_notifications { get; set; }
        public int require_full_payment { get; set; }
        public int active { get; set; }
        public Links _links { get; set; }
    }
}
