/*
 * Holds the string constants of the card processing extension. VCMessages gathers user-facing
 * messages and setting descriptions, which PXLocalizable registers for translation under the
 * Prefix group. VCConstants gathers keys for settings and request fields, which are used exactly
 * as written.
 */
using System;
using System.Linq;
using PX.Common;
using PX.Data;

namespace DalreLia.Descriptor
{
    /// <summary>
    /// Translations are matched by the message text itself, so editing the wording of a message
    /// here means existing translations of it no longer apply.
    /// </summary>
    [PXLocalizable(Prefix)]
    public class VCMessages
    {
        public const string Prefix = "Fenrerix Advanced Features For Acumatica";
        public const string Error = "Error";
        public const string SettingsEmpty = "Settings must be defined.";
        public const string Decline = "Decline";
        public const string AllowedValuesAre0and1 = "The allowed values are 0 and 1 only.";
        public const string TestCreds = "Testing of credentials not supported.";
        public const string UnknownDetailID = "Detail ID is unknown.";
        public const string NoResponse = "No Response from Gateway, please confirm settings in Processing Center";
        public const string AddPayment = "Add Payment";
        public const string EditPayment = "Edit Payment";
        public const string InvalidExpDate = "Invalid Expiration Date";
        /// <summary>
        /// Each Desc text from here to VerifyDesc labels the VCConstants key with the same stem:
        /// MerchantId, UserName, Password, AuthKey, BoltURL, CardConURL and Verify.
        /// </summary>
        public const string MerchantIdDesc = "Merchant Id";
        public const string UserNameDesc = "User Name";
        public const string PasswordDesc = "Password";
        public const string AuthKeyDesc = "Authorization Key";
        public const string BoltURLDesc = "URL for BOLT API";
        public const string CardConURLDesc = "URL for CardConnect API";
        public const string VerifyDesc = "Verify Cards";
        public const string CaptureACH = "Capture ACH Payment";
        public const string RefundACH = "Refund ACH Payment";
        public const string RecordACH = "Record ACH Payment";
        public const string VoidACH = "Void ACH Payment";
        public const string ValidateACH = "Validate ACH Payment";
        public const string EnterAmount = "Please Enter Payment Amount.";
        public const string InvalidProfile = "Invalid Profile";
        public const string InvalidDate = "Missing or Invalid Expiration Date";
    }


    /// <summary>
    /// These values are not marked localizable, so they stay identical in every language; keep
    /// their exact spelling and case, because they act as keys.
    /// </summary>
    public class VCConstants
    {
        public const string MerchantId = "MerchantId";
        public const string UserName = "UserName";
        public const string Password = "Password";
        public const string AuthKey = "AuthKey";
        public const string BoltURL = "BoltURL";
        public const string CardConURL = "CardConURL";
        public const string Verify = "Verify";
        /// <summary>
        /// From Expiry through Email the keys are lower case, unlike the capitalized setting keys
        /// above and Name below.
        /// </summary>
        public const string Expiry = "expiry";
        public const string Account = "account";
        public const string Address = "address";
        public const string City = "city";
        public const string Region = "region";
        public const string Country = "country";
        public const string Postal = "postal";
        public const string Profile = "profile";
        public const string Capture = "capture";
        public const string OrderId = "orderid";
        public const string InvoiceId = "invoiceid";
        public const string Email = "email";
        public const string Name = "Name";
    }
}
