/*
 * Holds one saved payment account as a flat set of string properties with no behavior of its own.
 * Every field, including identifiers, dates and billing address parts, stays a raw string, so
 * checking or converting a value is left to whatever fills or reads the object.
 */
namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class AccountVault
    {
        public string id { get; set; }
        public string title { get; set; }
        public string payment_method { get; set; }
        public string previous_transaction_id { get; set; }
        public string location_id { get; set; }
        public string contact_id { get; set; }
        /// <summary>
        /// Kept as a string, so any leading zeros in the number survive.
        /// </summary>
        public string account_number { get; set; }
        /// <summary>
        /// Bank routing number of an ach vault (sent only).
        /// </summary>
        public string routing { get; set; }
        /// <summary>
        /// MMyy.
        /// </summary>
        public string exp_date { get; set; }
        public string account_type { get; set; }
        public string account_holder_name { get; set; }
        public string first_six { get; set; }
        public string last_four { get; set; }
        public string billing_address { get; set; }
        public string billing_city { get; set; }
        public string billing_state { get; set; }
        public string billing_zip { get; set; }
    }
}
