/*
 * Adjusts the card transaction actions of the AR payment screen. Payment methods flagged as ACH
 * get relabeled actions, and toggling NewCard switches the payment profile between new-card mode
 * and an existing profile. Like the payment entry extension, it loads only when the feature
 * license check passes.
 */
using PX.Data;
using PX.Objects.AR.GraphExtensions;
using PX.Objects.CA;
using PX.Objects.Extensions.PaymentTransaction;
using PX.Common;
using PX.Objects.AR;
using PX.CCProcessing;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt;
using DalreLia.GraphExt.CardPresent;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPARPaymentTransactionExt : PXGraphExtension<ARPaymentEntryPaymentTransaction, ARPaymentEntry>
    {
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            }
            catch { return false; }
        }

        /// <summary>
        /// Payment methods whose extension has UsrVCPIsACH set hide the authorize and capture-only
        /// actions and relabel the remaining card actions for ACH.
        /// </summary>
        public void RowSelect(Events.RowSelected<ARPayment> e)
        {
            if (e.Row != null)
            {
                ARPayment row = e.Row;
                PaymentMethod pm = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
                var pmExt = pm?.GetExtension<VCPPaymentMethod>();

                if (pmExt?.UsrVCPIsACH == true)
                {
                    Base1.authorizeCCPayment.SetVisible(false);
                    Base1.captureOnlyCCPayment.SetVisible(false);
                    Base1.captureCCPayment.SetCaption("Capture ACH Payment");
                    Base1.creditCCPayment.SetCaption("Refund ACH Payment");
                    Base1.recordCCPayment.SetCaption("Record ACH Payment");
                    Base1.voidCCPayment.SetCaption("Void ACH Payment");
                    Base1.validateCCPayment.SetCaption("Validate ACH Payment");
                }
            }
        }

        /// <summary>
        /// The base delegate is not invoked, so the base PMInstanceID FieldUpdated logic does not
        /// run for this graph.
        /// </summary>
        public virtual void ARPayment_PMInstanceID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseMethod)
        {
        }

        /// <summary>
        /// Reacts only to external calls, that is, UI edits. Turning NewCard on sets PMInstanceID
        /// to the new-profile marker and may force SaveCard on. Turning it off re-defaults the
        /// instance and clears SaveCard.
        /// </summary>
        public virtual void ARPayment_NewCard_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseMethod)
        {
            ARPayment paymentRow = e.Row as ARPayment;
            PXCache cache = sender;

            bool? enableNewCard = paymentRow?.NewCard;

            if (paymentRow == null)
                return;

            if (e.ExternalCall && paymentRow != null)
            {
                if (enableNewCard == true)
                {
                    EnableNewCardMode(paymentRow, cache);
                    if (ForceSaveCard(paymentRow))
                        cache.SetValueExt<ARPayment.saveCard>(paymentRow, true);
                }
                else
                {
                    DisableNewCardMode(paymentRow, cache);
                }
            }
        }
        /// <summary>
        /// Returns true only when all of these hold: the customer class has SavePaymentProfiles
        /// "F", the method is a credit card requiring an account number, the document is a payment
        /// or prepayment, and the current center allows saving profiles. It reads the graph's
        /// Current records, so those must belong to this payment.
        /// </summary>
        protected bool ForceSaveCard(ARPayment payment)
        {
            bool forceSaveCard = false;
            PaymentMethod pm = Base.paymentmethod.Current;
            CustomerClass customerclass = Base.customerclass.Current;
            string savePaymentProfiles = customerclass?.SavePaymentProfiles;
            CCProcessingCenter processingCenter = Base.processingCenter.Current;

            if (savePaymentProfiles == "F")
                if (pm != null && pm.PaymentType == PaymentMethodType.CreditCard)
                    if (pm.IsAccountNumberRequired == true)
                        if (payment.DocType == ARDocType.Payment || payment.DocType == ARDocType.Prepayment)
                            if (processingCenter != null && processingCenter.AllowSaveProfile == true)
                            {
                                forceSaveCard = true;
                            }
            return forceSaveCard;
        }

        protected void DisableNewCardMode(ARPayment payment, PXCache cache)
        {
            //set the payment profile to exising mode and clear the selection
            cache.SetDefaultExt<ARPayment.pMInstanceID>(payment);

            //clear the save card flag
            cache.SetValueExt<ARPayment.saveCard>(payment, false);
        }

        protected void EnableNewCardMode(ARPayment payment, PXCache cache)
        {
            //new card mode
            cache.SetValueExt<ARPayment.pMInstanceID>(payment, PaymentTranExtConstants.NewPaymentProfile);
        }
    }
}
