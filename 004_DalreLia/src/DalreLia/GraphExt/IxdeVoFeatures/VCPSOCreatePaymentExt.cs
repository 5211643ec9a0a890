/*
 * Adds custom handling to the sales order quick-payment flow, and is active only while the
 * usrIxdeVoFeatures license check succeeds. For credit-card payment methods, the row-selected
 * handler shows the processing center field, and it hides the authorize action when the method is
 * flagged as ACH. The saved card, processing center and cash account chosen on the quick payment
 * are copied onto the AR payment both before the base fill and after the base creation. When no
 * card is set, the saved card defaults to the newest card recorded as created on the current
 * order.
 */
using PX.Data;
using PX.Objects.SO;
using DalreLia.DACExt.IxdeVoFeatures;
using static DalreLia.DACExt.VCPFeatureSetExtensions;
using PX.Objects.AR;
using PX.Objects.SO.GraphExtensions.SOOrderEntryExt;
using PX.Objects.CA;
using System.Linq;
using DalreLia.GraphExt;

namespace DalreLia.GraphExt.IxdeVoFeatures
{
    public class VCPSOCreatePaymentExt : PXGraphExtension<CreatePaymentExt, SOOrderEntry>
    {
        #region Static & Internals

        public static bool IsActive()
        {
            // Any exception from the license check counts as inactive, so the extension is not
            // loaded.
            try
            {
                return Licensing.LicenseActive<usrIxdeVoFeatures>();
            }
            catch
            {
                return false;
            }
        }

        #endregion

        #region Events

        protected void _(Events.RowSelected<SOQuickPayment> e)
        {
            if (e.Row != null)
            {
                SOQuickPayment row = e.Row;
                PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
                VCPPaymentMethod paymentMethodExt = paymentMethod?.GetExtension<VCPPaymentMethod>();
                // An unknown payment method leaves paymentMethod null, which falls to the else
                // branch and hides the processing center field.
                if (paymentMethod?.PaymentType == PaymentMethodType.CreditCard)
                {
                    PXUIFieldAttribute.SetVisible<SOQuickPayment.processingCenterID>(e.Cache, row, true);
                    PXUIFieldAttribute.SetEnabled<SOQuickPayment.processingCenterID>(e.Cache, row, true);
                    // The authorize action is only ever hidden here; no branch in this handler
                    // makes it visible again.
                    if (paymentMethodExt?.UsrVCPIsACH == true)
                        Base1.createPaymentAuthorize.SetVisible(false);
                }
                else
                {
                    PXUIFieldAttribute.SetVisible<SOQuickPayment.processingCenterID>(e.Cache, row, false);
                }
            }
        }

        #endregion

        #region Overrides

        public delegate void SetDefaultValuesDelegate(SOQuickPayment payment, SOOrder document);
        [PXOverride]
        public void SetDefaultValues(SOQuickPayment payment, SOOrder document, SetDefaultValuesDelegate baseObject)
        {
            // The base defaults run first so the checks below see the card they picked. For
            // example, payment 0 becomes null; payment 5 with order 7 becomes 7; with an order
            // value of null or 0, the base value stays.
            baseObject(payment, document);

            PXCache paymentCache = Base1.QuickPayment.Cache;
            // A saved card ID of zero is turned into null; otherwise the order's saved card, when
            // it has one, replaces the card defaulted for the payment.
            if (payment.PMInstanceID == 0)
            {
                paymentCache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, null);
            }
            else if ((document.PMInstanceID ?? 0) != 0)
            {
                paymentCache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, document.PMInstanceID);
            }
        }

        public delegate void PressButtonIfEnabledDelegate(PXAction action, bool suppressRedirectExc);
        [PXOverride]
        public void PressButtonIfEnabled(PXAction action, bool suppressRedirectExc, PressButtonIfEnabledDelegate baseMethod)
        {
            // Reads the action's non-public _Name field by reflection, which yields null if the
            // field is absent. The name is traced and also drives the exception filter below.
            string actionName = action?.GetType()?.GetField("_Name", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)?.GetValue(action)?.ToString();
            if (!string.IsNullOrWhiteSpace(actionName))
                PXTrace.WriteInformation(actionName);

            try
            {
                baseMethod?.Invoke(action, suppressRedirectExc);
            }
            catch (PXActionDisabledException)
            {
                // Only a disabled-action error for VoidCheck is swallowed. The same error for any
                // other name, including a null name, is rethrown.
                if (actionName != "VoidCheck")
                {
                    throw;
                }
            }
            catch
            {
                throw;
            }
        }

        public delegate ARPaymentEntry CreatePaymentDelegate(SOQuickPayment quickPayment, SOOrder document, string paymentType);
        [PXOverride]
        public ARPaymentEntry CreatePayment(SOQuickPayment quickPayment, SOOrder document, string paymentType, CreatePaymentDelegate baseMethod)
        {
            // These values are set after the base creation, so they replace whatever the base put
            // on the new payment. Plain assignment raises no field events.
            ARPaymentEntry paymentEntry = baseMethod(quickPayment, document, paymentType);

            ARPayment newPayment = paymentEntry.Document.Current;
            newPayment.ProcessingCenterID = quickPayment.ProcessingCenterID;
            newPayment.PMInstanceID = quickPayment.PMInstanceID;
            newPayment.CashAccountID = quickPayment.CashAccountID;

            return paymentEntry;
        }

        public delegate void FillARPaymentDelegate(ARPayment arpayment, SOQuickPayment quickPayment, SOOrder document);
        [PXOverride]
        public void FillARPayment(ARPayment arpayment, SOQuickPayment quickPayment, SOOrder document, FillARPaymentDelegate baseMethod)
        {
            // Setting these before the base call lets the base logic see them, though the base may
            // still change them.
            arpayment.ProcessingCenterID = quickPayment.ProcessingCenterID;
            arpayment.PMInstanceID = quickPayment.PMInstanceID;
            arpayment.CashAccountID = quickPayment.CashAccountID;

            baseMethod(arpayment, quickPayment, document);
        }

        #endregion

        #region Event Handlers

        protected void SOQuickPayment_PMInstanceID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e, PXFieldDefaulting BaseObject)
        {
            // The base handler sets its default first, and this handler can then replace it.
            BaseObject?.Invoke(sender, e);

            var qp = (e.Row as SOQuickPayment);
            var order = Base.Document.Current;
            if (qp != null)
            {
                // The test is on the row's current saved card, not on e.NewValue; a null or zero
                // card triggers the lookup.
                if (qp.PMInstanceID.GetValueOrDefault() == 0)
                {
                    // Sorting by newest creation time means the newest matching card is taken.
                    // With no current order, the type and number parameters are null.
                    var row = (CustomerPaymentMethod)PXSelect<CustomerPaymentMethod,
                    Where<VCPCustomerPaymentMethodExt.usrCreatedOnDocType, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocType>>,
                        And<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber>>,
                        And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                            And<CustomerPaymentMethod.paymentMethodID, Equal<Required<CustomerPaymentMethod.paymentMethodID>>>>>>,
                    OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>
                    >.Select(Base, order?.OrderType, order?.OrderNbr, qp.ProcessingCenterID, qp.PaymentMethodID);

                    // With no match, e.NewValue keeps the base default.
                    if (row != null)
                    {
                        e.NewValue = row.PMInstanceID;
                    }
                }
            }
        }

        #endregion
    }
}
