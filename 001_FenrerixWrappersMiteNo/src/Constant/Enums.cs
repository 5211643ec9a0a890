/*
 * Declares the status, type and source codes as int enums with explicit values, which must stay
 * equal to the numbers the service sends. The transaction classes keep status_id and type_id as
 * int?, so reading one as an enum needs a cast, and a number absent from the list casts without
 * error to an unnamed value.
 */
namespace Fenrerix.Wrappers.MiteNo.Constant
{
    public class Enums
    {
        public enum StatusID : int
        {
            Unknown = 0,
            ApprovedSale = 101,
            AuthOnlySale = 102,
            Refunded = 111,
            AvsOnly = 121,
            Pending = 131,
            Originating = 132,
            Originated = 133,
            Settled = 134,
            Settle = 191,
            Voided = 201,
            Declined = 301,
            /// <summary>
            /// The gateway could not process the transaction (an error, not a decline).
            /// </summary>
            Failed = 302,
            ChargeBack = 331
        }

        public enum TypeID : int
        {
            Sale = 20,
            AVS = 21,
            Settle = 22,
            Refund = 30,
            Credit = 40,
            Debit = 50,
            Unknown = 0
        }

        public enum SourceTypeID : int
        {
            /// <summary>
            /// Undefined is 0, the default of any uninitialised SourceTypeID, which keeps an unset
            /// value apart from an explicit Unknown of 1.
            /// </summary>
            Undefined = 0,
            Unknown = 1,
            Mobile = 2,
            Web = 3,
            IVR = 4,
            ContactStatement = 5,
            ContactPaymentMobile = 6,
            ContactPayment = 7,
            QuickInvoice = 8,
            Payform = 9,
            HostedPaymentPage = 10,
            Emulator = 11,
            Integration = 12,
            RecurringBilling = 13,
            RecurringSecondary = 14,
            DeclinedRecurring = 15
        }
    }
}
