// Stand-in for the Acumatica host: the card-processing SDK (PX.CCProcessingBase.*) that the plug-ins implement and use.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace PX.CCProcessingBase.Interfaces.V2
{
    public interface ICCProcessingPlugin
    {
        void TestCredentials(IEnumerable<SettingsValue> settingValues);
        IEnumerable<SettingsDetail> ExportSettings();
        string ValidateSettings(SettingsValue setting);
        T CreateProcessor<T>(IEnumerable<SettingsValue> settingValues) where T : class;
    }

    public interface ICCTransactionProcessor
    {
        ProcessingResult DoTransaction(ProcessingInput inputData);
    }

    public interface ICCProfileProcessor
    {
        string CreateCustomerProfile(CustomerData customerData);
        void UpdateCustomerProfile(CustomerData customerData);
        void DeleteCustomerProfile(string customerProfileId);
        CustomerData GetCustomerProfile(string customerProfileId);
        IEnumerable<CustomerData> GetAllCustomerProfiles();
        string CreatePaymentProfile(string customerProfileId, CreditCardData cardData);
        void UpdatePaymentProfile(string customerProfileId, CreditCardData cardData);
        void DeletePaymentProfile(string customerProfileId, string paymentProfileId);
        CreditCardData GetPaymentProfile(string customerProfileId, string paymentProfileId);
        IEnumerable<CreditCardData> GetAllPaymentProfiles(string customerProfileId);
    }

    public interface ICCHostedFormProcessor
    {
        HostedFormData GetDataForCreateForm(CustomerData customerData);
        HostedFormData GetDataForCreateForm(CustomerData customerData, AddressData addressData);
        HostedFormData GetDataForManageForm(CustomerData customerData, CreditCardData cardData);
    }

    public interface ICCHostedPaymentFormProcessor
    {
        HostedFormData GetDataForPaymentForm(ProcessingInput inputData);
    }

    public interface ICCHostedPaymentFormResponseParser
    {
        HostedFormResponse Parse(string input);
    }

    public interface ICCTransactionGetter
    {
        TransactionData GetTransaction(string transactionId);
        IEnumerable<TransactionData> GetTransactionsByCustomer(string customerProfileId, TransactionSearchParams searchParams = null);
        IEnumerable<TransactionData> GetUnsettledTransactions(TransactionSearchParams searchParams = null);
    }

    public interface ICCProfileCreator
    {
        TranProfile GetOrCreatePaymentProfileFromTransaction(string transactionId, CreateTranPaymentProfileParams cParams);
    }

    public interface ICCTranStatusGetter
    {
        CCTranStatus GetTranStatus(ProcessingResult result);
    }

    public interface ICCWebhookResolver { }

    public class SettingsValue
    {
        public string DetailID { get; set; }
        public string Value { get; set; }
    }

    public class SettingsDetail
    {
        public string DetailID { get; set; }
        public string Descr { get; set; }
        public string DefaultValue { get; set; }
        public bool IsEncryptionRequired { get; set; }
    }

    public class ProcessingInput
    {
        public CCTranType TranType { get; set; }
        public decimal Amount { get; set; }
        public string CuryID { get; set; }
        public Guid? TranUID { get; set; }
        public string OrigTranID { get; set; }
        public CreditCardData CardData { get; set; }
        public CustomerData CustomerData { get; set; }
        public DocumentData DocumentData { get; set; }
    }

    public class DocumentData
    {
        public string DocType { get; set; }
        public string DocRefNbr { get; set; }
        public List<DocumentDetailData> DocumentDetails { get; set; }
    }

    public class DocumentDetailData
    {
        public string ItemID { get; set; }
    }

    public class ProcessingResult
    {
        public string ResponseCode { get; set; }
        public string TransactionNumber { get; set; }
        public string AuthorizationNbr { get; set; }
        public string ResponseText { get; set; }
        public string ResponseReasonCode { get; set; }
        public string ResponseReasonText { get; set; }
        public CcvVerificationStatus CcvVerificatonStatus { get; set; }
    }

    public class CustomerData
    {
        public string CustomerProfileID { get; set; }
        public string CustomerName { get; set; }
        public string CustomerCD { get; set; }
        public string Email { get; set; }
    }

    public class CreditCardData
    {
        public string PaymentProfileID { get; set; }
        public string CardNumber { get; set; }
        public DateTime? CardExpirationDate { get; set; }
        public string CardType { get; set; }
        public CCCardType CardTypeCode { get; set; }
        public string CVV { get; set; }
        public AddressData AddressData { get; set; }
    }

    public class AddressData
    {
        public string Address { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string Country { get; set; }
        public string PostalCode { get; set; }
        public string Email { get; set; }
        public string Fax { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Phone { get; set; }
    }

    public class TransactionData
    {
        public decimal Amount { get; set; }
        public string AuthCode { get; set; }
        public string DocNum { get; set; }
        public string AccountNumber { get; set; }
        public string CustomerId { get; set; }
        public string PaymentId { get; set; }
        public string ResponseReasonText { get; set; }
        public string TranID { get; set; }
        public string CardType { get; set; }
        public string RefTranID { get; set; }
        public Guid? TranUID { get; set; }
        public DateTime? SubmitTime { get; set; }
        public CCCardType CardTypeCode { get; set; }
        public CCTranType TranType { get; set; }
        public CCTranStatus TranStatus { get; set; }
    }

    public class TransactionSearchParams
    {
        public string PaymentProfileId { get; set; }
        public int Limit { get; set; }
        public int Offset { get; set; }
    }

    public class HostedFormData
    {
        public string Token { get; set; }
        public string Caption { get; set; }
        public string Url { get; set; }
        public bool UseGetMethod { get; set; }
        public Dictionary<string, string> Parameters { get; set; }
    }

    public class HostedFormResponse
    {
        public string TranID { get; set; }
    }

    public class TranProfile
    {
        public string CustomerProfileId { get; set; }
        public string PaymentProfileId { get; set; }
    }

    public class CreateTranPaymentProfileParams
    {
        public string PCCustomerId { get; set; }
        public string LocalCustomerId { get; set; }
    }

    public enum CCTranType
    {
        AuthorizeOnly,
        AuthorizeAndCapture,
        PriorAuthorizedCapture,
        CaptureOnly,
        Credit,
        Void,
        VoidOrCredit,
    }

    public enum CCTranStatus
    {
        Approved,
        Declined,
        Error,
        HeldForReview,
    }

    // The plug-ins spell two brands both ways; the aliases share one value.
    public enum CCCardType
    {
        Other,
        Visa,
        MasterCard,
        Mastercard = MasterCard,
        AmericanExpress,
        Amex = AmericanExpress,
        Discover,
    }

    public enum CcvVerificationStatus
    {
        Unknown,
        Match,
        NotMatch,
        NotProcessed,
        ShouldHaveBeenPresent,
        IssuerUnableToProcessRequest,
    }

    public class CCProcessingException : Exception
    {
        public enum ExceptionReason
        {
            PoorlyConfigured,
        }

        public CCProcessingException(string message) : base(message) { }

        /// <summary>
        /// The reason is dropped in this stub; Acumatica's exception keeps it so callers can read
        /// why processing failed.
        /// </summary>
        public CCProcessingException(string message, ExceptionReason reason) : base(message) { }
    }
}

namespace PX.CCProcessingBase.Attributes
{
    [AttributeUsage(AttributeTargets.Class)]
    public class PXDisplayTypeNameAttribute : Attribute
    {
        public PXDisplayTypeNameAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }
}

namespace PX.CCProcessingBase
{
    public enum CCServiceAction
    {
        HostedTransaction,
        paymentformcallback,
    }

    // Web locations of the host; without a web request there is none (null).
    public static class CCPaymentProcessingHelper
    {
        public static string GetPaymentConnectorUrl(HttpContext context)
        {
            string root = CCServiceEndpointHelper.AppRoot(context);
            return root == null ? null : root + "/Frames/PaymentConnector.html";
        }
    }

    public static class CCServiceEndpointHelper
    {
        public static string GetUrl(CCServiceAction action, Dictionary<string, string> query)
        {
            string root = AppRoot(HttpContext.Current);
            if (root == null)
                return null;
            var parts = new List<string> { "action=" + action };
            if (query != null)
                parts.AddRange(query.Select(p => HttpUtility.UrlEncode(p.Key) + "=" + HttpUtility.UrlEncode(p.Value)));
            return root + "/CCService?" + string.Join("&", parts);
        }

        internal static string AppRoot(HttpContext context)
        {
            HttpRequest request = context?.Request;
            if (request?.Url == null)
                return null;
            return request.Url.GetLeftPart(UriPartial.Authority) + (request.ApplicationPath ?? "").TrimEnd('/');
        }
    }
}
