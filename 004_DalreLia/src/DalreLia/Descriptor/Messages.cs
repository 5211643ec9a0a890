/*
 * Holds the localizable text shown to users during card-present payments.
 */
using PX.Common;

namespace DalreLia.Descriptor
{
    [PXLocalizable("CardPresent")]
    public static class Messages
    {
        /// <summary>
        /// Shown when a card transaction amount is not above zero.
        /// </summary>
        public const string ZeroDollarError = "Credit Card transaction amount must be greater than $0.00";
        public const string EnterAmount     = "Please Enter Payment Amount.";
        public const string SaveOrder       = "Please save order before processing.";
        public const string SelectCard = "Select Existing or Create New Card";
    }
}
