/*
 * Describes a transaction sent with a terminal_id: payment details, card or account fragments,
 * amounts, results, settlement and return dates, room and folio fields, entry mode and EMV receipt
 * data. It mirrors Transaction but adds terminal_id, billing_zip, save_account and
 * transaction_settlement_status and lacks the account number, expiry and ach_sec_code members.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Routertransaction
    {
        public string id { get; set; }
        /// <summary>
        /// payment_method, action, entry_mode_id and cvv_response are free strings; Constants holds
        /// named codes of the same string type for these.
        /// </summary>
        public string payment_method { get; set; }
        public string terminal_id { get; set; }
        public string action { get; set; }
        public string billing_zip { get; set; }
        public string account_vault_id { get; set; }
        public string recurring_id { get; set; }
        public string first_six { get; set; }
        public string last_four { get; set; }
        public string cvv_response { get; set; }
        public string account_holder_name { get; set; }
        /// <summary>
        /// Amounts are decimal? so money keeps exact decimal fractions and null marks an amount not
        /// sent, as opposed to zero.
        /// </summary>
        public decimal? transaction_amount { get; set; }
        public string description { get; set; }
        public string contact_id { get; set; }
        public bool? save_account { get; set; }
        public string avs { get; set; }
        public string batch { get; set; }
        public string item { get; set; }
        public string order_num { get; set; }
        public string timestamp { get; set; }
        public string verbiage { get; set; }
        public string transaction_settlement_status { get; set; }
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
        public string auth_code { get; set; }
        /// <summary>
        /// status_id and type_id are int?, so reading them as StatusID or TypeID needs a null check
        /// and a cast.
        /// </summary>
        public int? status_id { get; set; }
        public int? type_id { get; set; }
        public string location_id { get; set; }
        public string settle_date { get; set; }
        public string charge_back_date { get; set; }
        public string void_date { get; set; }
        public string account_type { get; set; }
        public bool? is_recurring { get; set; }
        public string checkin_date { get; set; }
        public string checkout_date { get; set; }
        /// <summary>
        /// room_num, room_rate, checkin_date, checkout_date, folio_num, advance_deposit and no_show
        /// stay null unless the payload supplies them.
        /// </summary>
        public string room_num { get; set; }
        public decimal? room_rate { get; set; }
        public bool? advance_deposit { get; set; }
        public bool? no_show { get; set; }
        public string entry_mode_id { get; set; }
        public EmvReceiptData emv_receipt_data { get; set; }
        public string folio_num { get; set; }
        public Links _links { get; set; }
    }
}
