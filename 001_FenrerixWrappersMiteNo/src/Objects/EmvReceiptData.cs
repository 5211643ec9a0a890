/*
 * Holds the EMV receipt strings a transaction can carry, one property per receipt field.
 */
namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class EmvReceiptData
    {
        public string AID { get; set; }
        public string APPLAB { get; set; }
        public string APPN { get; set; }
        public string CVM { get; set; }
        public string TSI { get; set; }
        public string TVR { get; set; }
    }
}
