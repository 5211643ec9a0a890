/*
 * Carries the processing center and stored card (PMInstanceID) chosen on a sales invoice into its
 * quick payment and the AR payment built from it. SetDefaultValues seeds the quick payment from
 * the invoice, and the PMInstanceID FieldSelecting handler fills a missing card from one created
 * on this invoice. CreatePayment and FillARPayment copy both values onto the payment after the
 * base logic runs. Authorization is hidden for credit-card methods flagged as ACH, and a
 * disabled-action error is ignored only for VoidCheck.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Objects.SO;
using PX.Objects.SO.GraphExtensions.SOInvoiceEntryExt;
using DalreLia.DACExt.IxdeVoFeatures;
using System.Reflection;
using System.Collections.Generic;
using PX.Common;
using PX.Objects;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPSOInvoiceCreatePaymentExt : PXGraphExtension<CreatePaymentExt, SOInvoiceEntry>
    {
        public static bool IsActive()
        {
            // Exceptions from the license check count as inactive.
            try {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            } catch {
                return false;
            }
        }

        #region Delegate definitions

        /// <summary>
        /// Signatures mirror the overridden base methods so PXOverride can pass the base
        /// implementation in.
        /// </summary>
        public delegate void SetDefaultValuesDelegate(SOQuickPayment payment, ARInvoice document);

        public delegate void PressButtonIfEnabledDelegate(PXAction action, bool suppressRedirectExc);

        public delegate ARPaymentEntry CreatePaymentDelegate(SOQuickPayment quickPayment, ARInvoice document, string paymentType);

        public delegate void FillARPaymentDelegate(ARPayment arpayment, SOQuickPayment quickPayment, ARInvoice document);

        #endregion

        protected void _(PX.Data.Events.RowSelected<PX.Objects.SO.SOQuickPayment> e)
        {
            if (e.Row != null)
            {
                PX.Objects.SO.SOQuickPayment payment = e.Row;
                PaymentMethod pMethod = VCPPaymentMethod.PK.Find(Base, payment.PaymentMethodID);
                VCPPaymentMethod pMethodExt =
                    pMethod?.GetExtension<VCPPaymentMethod>();
                // Nothing happens when the payment method is not found. The button is hidden only
                // for credit-card type methods whose UsrVCPIsACH flag is true, and this handler
                // never makes it visible again.
                if (pMethod?.PaymentType == PaymentMethodType.CreditCard && pMethodExt?.UsrVCPIsACH == true)
                {
                    Base1.createPaymentAuthorize.SetVisible(false);
                }
            }
        }

        [PXOverride]
        public ARPaymentEntry CreatePayment(SOQuickPayment quickPayment, ARInvoice document, string paymentType, CreatePaymentDelegate baseMethod)
        {
            // The base call builds the payment graph first. The two values are then set, and
            // UpdateCurrent pushes them through the cache so they are kept.
            ARPaymentEntry result = baseMethod(quickPayment, document, paymentType);
            result.Document.Current.ProcessingCenterID = quickPayment.ProcessingCenterID;
            result.Document.Current.PMInstanceID = quickPayment.PMInstanceID;
            result.Document.UpdateCurrent();
            return result;
        }


        [PXOverride]
        public void FillARPayment(ARPayment arpayment, SOQuickPayment quickPayment, ARInvoice document, FillARPaymentDelegate baseMethod)
        {
            // The base fill runs first, so these assignments override anything it set.
            baseMethod(arpayment, quickPayment, document);
            arpayment.ProcessingCenterID = quickPayment.ProcessingCenterID;
            arpayment.PMInstanceID = quickPayment.PMInstanceID;
        }

        [PXOverride]
        public void SetDefaultValues(SOQuickPayment payment, ARInvoice document, SetDefaultValuesDelegate baseObject)
        {
            baseObject(payment, document);
            PXCache quickPayCache = Base1.QuickPayment.Cache;
            VCPARInvoice ext = document.GetExtension<VCPARInvoice>();

            quickPayCache.SetValueExt<SOQuickPayment.processingCenterID>(payment, ext.UsrCCProcessingCenterID);
            // Zero is mapped to null, so 0 becomes null while 57 is copied as is. A null
            // PMInstanceID also ends up null through the else branch.
            if (document.PMInstanceID == 0)
            {
                quickPayCache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, null);
            }
            else
            {
                quickPayCache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, document.PMInstanceID);
            }
        }

        [PXOverride]
        public void PressButtonIfEnabled(PXAction action, bool suppressRedirectExc, PressButtonIfEnabledDelegate baseMethod)
        {
            // Reads the action's private _Name field by reflection. If the field is missing or
            // empty, nothing is traced and the name stays null.
            string actionName = action?.GetType()?.GetField("_Name", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(action)?.ToString();
            if (!string.IsNullOrWhiteSpace(actionName)) PXTrace.WriteInformation(actionName);
            try
            {
                baseMethod?.Invoke(action, suppressRedirectExc);
            }
            catch (PXActionDisabledException)
            {
                // A disabled-action exception is swallowed only for the action named VoidCheck;
                // every other error propagates.
                if(actionName != "VoidCheck")
                {
                    throw;
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Wraps the base FieldSelecting handler. After the base handler runs, an empty card (null
        /// or 0) is replaced by the newest customer payment method recorded as created on the
        /// current invoice with the same processing center and payment method.
        /// </summary>
        protected void SOQuickPayment_PMInstanceID_FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e, PXFieldSelecting BaseObject)
        {
            BaseObject?.Invoke(sender, e);
            SOQuickPayment payment = (SOQuickPayment)e.Row;
            SOInvoice invoice = Base.SODocument.Current;

            if (payment != null)
            {
                if (payment.PMInstanceID.GetValueOrDefault() == 0)
                {
                    CustomerPaymentMethod primaryPaymentMethod = PXSelect<CustomerPaymentMethod,
                    Where<VCPCustomerPaymentMethodExt.usrCreatedOnDocType,
                        Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocType>>,
                        And<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber,
                        Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber>>,
                        And<CustomerPaymentMethod.cCProcessingCenterID,
                        Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                        And<CustomerPaymentMethod.paymentMethodID,
                        Equal<Required<CustomerPaymentMethod.paymentMethodID>>>>>>,
                    OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>.Select(Base, invoice?.DocType, invoice?.RefNbr,
                    payment.ProcessingCenterID, payment.PaymentMethodID);

                    if (primaryPaymentMethod != null)
                    {
                        e.ReturnValue = primaryPaymentMethod.PMInstanceID;
                        // The found ID goes into the returned value, through the cache and onto
                        // the record directly. RowSelected is then raised so UI state such as the
                        // authorize button's visibility is recomputed.
                        sender.SetValueExt<SOQuickPayment.pMInstanceID>(payment, e.ReturnValue);
                        payment.PMInstanceID = (int?)e.ReturnValue;
                        sender.RaiseRowSelected(payment);
                    }
                }
            }
        }
    }
}
