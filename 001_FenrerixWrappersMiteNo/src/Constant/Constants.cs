/*
 * Groups short string codes by kind into nested classes: card entry modes, CVV response codes,
 * payment methods and transaction actions. The transaction classes hold action, payment_method,
 * entry_mode_id and cvv_response as plain strings, so nothing but matching text ties those
 * properties to these values.
 */
namespace Fenrerix.Wrappers.MiteNo.Constant
{
    public class Constants
    {
        public class EntryModes
        {
            public const string BarCode = "B";
            public const string Swiped = "S";
            public const string Keyed = "K";
            public const string ChipCard = "C";
            /// <summary>
            /// Codes are unique only within a group: Proximity here and
            /// CVVResponseCodes.NotProcessed share the value P, so a bare code does not tell which
            /// group it belongs to.
            /// </summary>
            public const string Proximity = "P";
            public const string Fallback = "F";
        }

        public class CVVResponseCodes
        {
            public const string Blank = "";
            public const string Match = "M";
            public const string NoMatch = "N";
            public const string NotProcessed = "P";
            public const string Unreadable = "S";
            public const string Unknown = "U";
            public const string NoResponse = "X";
        }

        public class PaymentMethods
        {
            /// <summary>
            /// Being const, each value is compiled into the code that uses it, so callers must be
            /// rebuilt after a value changes.
            /// </summary>
            public const string CreditCard = "cc";
            public const string ACH = "ach";
        }

        public class Actions
        {
            public const string Sale = "sale";
            public const string Refund = "refund";
            public const string Void = "void";
            public const string PartialReversal = "partialreversal";
            public const string AuthOnly = "authonly";
            public const string AuthComplete = "authcomplete";
            public const string AuthIncrement = "authincrement";
            public const string Force = "force";
            public const string TipAdjust = "tipadjust";
            public const string Debit = "debit";
            public const string Credit = "credit";
            public const string Edit = "edit";
        }


    }
}
