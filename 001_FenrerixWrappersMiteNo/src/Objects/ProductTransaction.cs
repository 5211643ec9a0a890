/*
 * Describes one payment product of a location: its payment method, processor, receipt options, vt_
 * switches, velocity limits, batch, hosted payment page and level3 settings.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class ProductTransaction
    {
        public string id { get; set; }
        public string payment_method { get; set; }
        public string processor { get; set; }
        public string title { get; set; }
        /// <summary>
        /// The receipt_ members typed object take any payload shape, so read them by checking their
        /// runtime type.
        /// </summary>
        public object receipt_header { get; set; }
        public object receipt_footer { get; set; }
        public object receipt_add_account_above_signature { get; set; }
        public object receipt_add_recurring_above_signature { get; set; }
        public object receipt_logo { get; set; }
        /// <summary>
        /// Switches mix two types: the vt_ field requirements and display flags are bools, while
        /// vt_enable_tip, vt_billing_phone, vt_clerk_number and the allow, active and
        /// auto_decline_cvv flags are ints, so code testing them must use the matching form.
        /// </summary>
        public bool receipt_show_contact_name { get; set; }
        public string industry_type { get; set; }
        public object partner { get; set; }
        public bool vt_cvv { get; set; }
        public bool vt_street { get; set; }
        public bool vt_zip { get; set; }
        public bool vt_order_num { get; set; }
        public bool display_avs { get; set; }
        public bool vt_enable { get; set; }
        public int vt_enable_tip { get; set; }
        /// <summary>
        /// Holds the VelocitySettings limits object and is null when the payload leaves it out.
        /// </summary>
        public VelocitySettings velocity_settings { get; set; }
        public object surcharge { get; set; }
        public string default_transaction_type { get; set; }
        public bool vt_require_street { get; set; }
        public bool vt_require_zip { get; set; }
        public bool vt_enable_sales_tax { get; set; }
        public bool vt_override_sales_tax_allowed { get; set; }
        public int current_batch { get; set; }
        public int vt_billing_phone { get; set; }
        public int vt_clerk_number { get; set; }
        public int quick_invoice_allow { get; set; }
        public int active { get; set; }
        public int hosted_payment_page_max_allowed { get; set; }
        public int hosted_payment_page_allow { get; set; }
        public int auto_decline_cvv { get; set; }
        public int level3_allow { get; set; }
        public object level3_default { get; set; }
        public int tax_surcharge_config { get; set; }
        public Links _links { get; set; }
    }
}
