/*
 * Describes a location with its identifiers, address, phone and fax, aba and dda values, keys,
 * time zone, receipt logo, branding url, parent_id and links.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Location
    {
        public string id { get; set; }
        public string account_number { get; set; }
        public string location_api_id { get; set; }
        public string name { get; set; }
        public string address1 { get; set; }
        public string address2 { get; set; }
        public string city { get; set; }
        public string state { get; set; }
        /// <summary>
        /// This is named zip in Locationinfo, so the value does not carry between the two classes
        /// by name.
        /// </summary>
        public string zip_code { get; set; }
        public string office_phone { get; set; }
        public string office_ext_phone { get; set; }
        public string fax { get; set; }
        public string aba { get; set; }
        public string dda { get; set; }
        public string ticket_hash_key { get; set; }
        public string tz { get; set; }
        public string receipt_logo { get; set; }
        /// <summary>
        /// created_ts is a plain int, so when absent it reads as 0, while the nullable modified_ts
        /// below stays null.
        /// </summary>
        public int created_ts { get; set; }
        public int? modified_ts { get; set; }
        public string location_api_key { get; set; }
        public string branding_domain_url { get; set; }
        public string parent_id { get; set; }
        public Links _links { get; set; }
    }
}
