/*
 * Zeroes out a declined or failed credit-card payment after a card transaction is processed, when
 * the AR setup extension's UsrZeroDeclinePayment flag is on. Each overridden action handler runs
 * the base handling first and then calls CheckForDecline with the transaction type it handles.
 * CheckForDecline sets the payment's original amounts to zero, along with the applied amount of
 * every sales-order and AR adjustment on the payment graph.
 */
using System.Collections.Generic;
using System.Linq;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.AR.CCPaymentProcessing.Common;
using PX.Objects.CA.Mixins;
using PX.Objects.Extensions.PaymentTransaction;
using PX.Objects.CA;
using PX.Objects.AR.CCPaymentProcessing;
using PX.Objects;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Objects.SO.GraphExtensions.ARPaymentEntryExt;
using PX.Objects.SO;

namespace DalreLia.OtherClasses
{
    public class VCPARPaymentAfterProcessingManager : ARPaymentAfterProcessingManager
    {
        private static void CheckForDecline(ARPaymentEntry paymentGraph, CCTranType tranType, bool success)
        {
            ARPayment doc = paymentGraph.Document.Current;

            ARSetup arSetup = paymentGraph.arsetup.Current;
            VCPARSetupExt arSetupExt = arSetup?.GetExtension<VCPARSetupExt>();
            // A missing setup record or extension gives null, which GetValueOrDefault treats as
            // false, so nothing is changed.
            bool? zeroDeclinePayment = arSetupExt?.UsrZeroDeclinePayment;

            if (zeroDeclinePayment.GetValueOrDefault())
            {
                // Capture types (AuthorizeAndCapture, PriorAuthorizedCapture, CaptureOnly) qualify
                // only when IsCCCaptureFailed is true, and AuthorizeOnly qualifies only when
                // IsCCAuthorized is not true. For example, an AuthorizeAndCapture with
                // IsCCCaptureFailed false leaves the amounts unchanged.
                if ((doc.IsCCPayment == true) && (((doc.IsCCCaptureFailed == true) && (tranType == CCTranType.AuthorizeAndCapture || tranType == CCTranType.PriorAuthorizedCapture || tranType == CCTranType.CaptureOnly)) || ((doc.IsCCAuthorized != true) && (tranType == CCTranType.AuthorizeOnly))))
                {
                    doc.CuryOrigDocAmt = 0;
                    doc.OrigDocAmt = 0;
                    // The header is zeroed before its applications, and each row is pushed through
                    // its view's Update so the graph's cache holds the change.
                    paymentGraph.Document.Update(doc);

                    foreach (SOAdjust soAdj in paymentGraph.GetOrdersToApplyTabExtension(false).SOAdjustments.Select())
                    {
                        soAdj.CuryAdjgAmt = 0;
                        paymentGraph.GetOrdersToApplyTabExtension(false)?.SOAdjustments.Update(soAdj);
                    }

                    foreach (ARAdjust adj in paymentGraph.Adjustments.Select())
                    {
                        adj.CuryAdjgAmt = 0;
                        paymentGraph.Adjustments.Update(adj);
                    }
                }
            }
        }

        public override void RunAuthorizeActions(IBqlTable table, bool success)
        {
            // The base call comes first, so the check reads the document as the base handling
            // leaves it.
            base.RunAuthorizeActions(table, success);
            CheckForDecline(Graph, CCTranType.AuthorizeOnly, success);
        }

        public override void RunCaptureActions(IBqlTable table, bool success)
        {
            base.RunCaptureActions(table, success);
            CheckForDecline(Graph, CCTranType.AuthorizeAndCapture, success);
        }

        public override void RunPriorAuthorizedCaptureActions(IBqlTable table, bool success)
        {
            base.RunPriorAuthorizedCaptureActions(table, success);
            CheckForDecline(Graph, CCTranType.PriorAuthorizedCapture, success);
        }
        public override void RunCaptureOnlyActions(IBqlTable table, bool success)
        {
            base.RunCaptureOnlyActions(table, success);
            CheckForDecline(Graph, CCTranType.CaptureOnly, success);
        }
    }

}
