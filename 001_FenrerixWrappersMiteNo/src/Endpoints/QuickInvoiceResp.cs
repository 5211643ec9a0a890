/*
 * Envelope pairing one QuickInvoice with the Errors map of the call.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class QuickInvoiceResp
    {
        public QuickInvoice quickinvoice { get; set; }
        public Errors errors { get; set; }
    }
}
