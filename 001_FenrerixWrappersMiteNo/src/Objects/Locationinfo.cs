/*
 * Gives an expanded view of a location that nests its product configurations, branding domain,
 * terminals and tags beside the address and contact fields.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Locationinfo
    {
        public string id { get; set; }
        public string name { get; set; }
        public string address1 { get; set; }
        public string address2 { get; set; }
        public string city { get; set; }
        public string state { get; set; }
        public string zip { get; set; }
        public string office_phone { get; set; }
        public string office_ext_phone { get; set; }
        public string fax { get; set; }
        public string tz { get; set; }
        /// <summary>
        /// Transaction products come as a list while the file, account vault and recurring products
        /// are single objects, each null if not sent.
        /// </summary>
        public List<ProductTransaction> product_transactions { get; set; }
        public ProductFile product_file { get; set; }
        public string branding_domain_url { get; set; }
        public ProductAccountvault product_accountvault { get; set; }
        public ProductRecurring product_recurring { get; set; }
        public string default_cc { get; set; }
        public string default_ach { get; set; }
        public BrandingDomain branding_domain { get; set; }
        public bool contact_email_trx_receipt_default { get; set; }
        public List<Terminal> terminals { get; set; }
        public List<Tag> tags { get; set; }
        /// <summary>
        /// show_contact_notes and show_contact_files are ints, whereas
        /// contact_email_trx_receipt_default is a bool, so flag checks differ in form.
        /// </summary>
        public int show_contact_notes { get; set; }
        public int show_contact_files { get; set; }
        public Links _links { get; set; }
    }
}
