/*
 * Describes a single payment transaction with account details, amounts, result fields, status and
 * type codes, settlement, void and chargeback dates, room and folio fields, entry mode and EMV
 * receipt data. Every value-typed member is nullable, so any member the payload omits reads as
 * null rather than a default.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Transaction
    {
        public string id { get; set; }
        public string contact_id { get; set; }
        public string ach_sec_code { get; set; }
        public string payment_method { get; set; }
        public string action { get; set; }
        public string account_number { get; set; }
        public string exp_date { get; set; }
        public string account_vault_id { get; set; }
        public string recurring_id { get; set; }
        public string first_six { get; set; }
        public string last_four { get; set; }
        public string account_holder_name { get; set; }
        /// <summary>
        /// transaction_amount and auth_amount are kept separately as decimal? values; neither is
        /// derived from the other in this class.
        /// </summary>
        public decimal? transaction_amount { get; set; }
        public string description { get; set; }
        public string transaction_code { get; set; }
        public string avs { get; set; }
        public string batch { get; set; }
        public string item { get; set; }
        public string order_num { get; set; }
        public string timestamp { get; set; }
        public string verbiage { get; set; }
        public string effective_date { get; set; }
        public string routing { get; set; }
        public string return_date { get; set; }
        public int? created_ts { get; set; }
        public int? modified_ts { get; set; }
        public string transaction_api_id { get; set; }
        public int? terms_agree { get; set; }
        public string notification_email_address { get; set; }
        public bool? notification_email_sent { get; set; }
        public string response_message { get; set; }
        public decimal? auth_amount { get; set; }
        public string previous_transaction_id { get; set; }
        public string cvv_response { get; set; }
        public string auth_code { get; set; }
        /// <summary>
        /// These are int? rather than the StatusID and TypeID enums, so use a null check and a
        /// cast; a cast accepts any int, listed or not.
        /// </summary>
        public int? status_id { get; set; }
        public int? type_id { get; set; }
        public string location_id { get; set; }
        public string settle_date { get; set; }
        public string charge_back_date { get; set; }
        public string void_date { get; set; }
        public string account_type { get; set; }
        public bool? is_recurring { get; set; }
        /// <summary>
        /// is_recurring and is_accountvault are bool?, so null means not stated, distinct from
        /// false.
        /// </summary>
        public bool? is_accountvault { get; set; }
        public string checkin_date { get; set; }
        public string checkout_date { get; set; }
        public string room_num { get; set; }
        public decimal? room_rate { get; set; }
        public bool? advance_deposit { get; set; }
        public bool? no_show { get; set; }
        public string entry_mode_id { get; set; }
        /// <summary>
        /// emv_receipt_data and _links are nested objects that are null when absent, so guard
        /// before reading their members.
        /// </summary>
        public EmvReceiptData emv_receipt_data { get; set; }
        public string folio_num { get; set; }
        public Links _links { get; set; }
    }
}
