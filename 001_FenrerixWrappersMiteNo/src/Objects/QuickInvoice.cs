/*
 * Describes a quick invoice: the products and contact it bills, its line items, due and expiry
 * dates, amounts, notification days, status, audit fields and its linked transactions.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class QuickInvoice
    {
        public string ach_product_transaction_id { get; set; }
        public string cc_product_transaction_id { get; set; }
        /// <summary>
        /// Flags such as active, is_active and allow_partial_pay are bool?, so null means not
        /// given, distinct from false.
        /// </summary>
        public bool? active { get; set; }
        public bool? attach_files_to_email { get; set; }
        public string contact_api_id { get; set; }
        public string customer_id { get; set; }
        public string dl_number { get; set; }
        public string dl_state { get; set; }
        public string dob_year { get; set; }
        public string id { get; set; }
        public string location_id { get; set; }
        public string contact_id { get; set; }
        public object invoice_number { get; set; }
        public string title { get; set; }
        public object item_header { get; set; }
        /// <summary>
        /// An array of pairs, each a string key with a decimal amount, so duplicate keys are
        /// allowed and item order is kept.
        /// </summary>
        public KeyValuePair<string, decimal>[] item_list { get; set; }
        public object item_footer { get; set; }
        /// <summary>
        /// status_id and payment_status_id are non-nullable ints and read as 0 when absent.
        /// </summary>
        public int status_id { get; set; }
        public int payment_status_id { get; set; }
        /// <summary>
        /// amount_due is a nullable decimal but remaining_balance is a string, so comparing the two
        /// requires parsing the string first.
        /// </summary>
        public decimal? amount_due { get; set; }
        public string remaining_balance { get; set; }
        public string due_date { get; set; }
        public string expire_date { get; set; }
        public string email { get; set; }
        public bool? allow_partial_pay { get; set; }
        public int notification_days_before_due_date { get; set; }
        public int notification_on_due_date { get; set; }
        public int notification_days_after_due_date { get; set; }
        public bool? is_active { get; set; }
        public int? created_ts { get; set; }
        public string created_user_id { get; set; }
        public int? modified_ts { get; set; }
        public string modified_user_id { get; set; }
        public string transaction_id { get; set; }
        public List<Transaction> transactions { get; set; }
        public Links _links { get; set; }
    }
}
