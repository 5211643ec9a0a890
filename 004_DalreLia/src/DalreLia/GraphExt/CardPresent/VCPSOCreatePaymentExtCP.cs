/*
 * Extends the sales order quick-payment flow so a refund can go through a card-present terminal
 * instead of a stored card. For refunds, the UI events show the terminal field only when the
 * payment method is of type "CCD", is available for card present, and its processing center is
 * flagged for card present. The terminal field defaults to the current user's default terminal for
 * that center, and "xxx" means no terminal. When a terminal is chosen, PMInstanceID is forced to
 * 0; otherwise the stored card is kept. FillARPayment and CreatePayment copy the center, terminal,
 * card and cash account from the quick payment onto the ARPayment, and changing the processing
 * center clears the card and the terminal so both default again.
 */
using System;
using System.Linq;
using PX.Common;
using PX.Data;
using PX.Data.BQL;
using PX.Data.BQL.Fluent;
using PX.Api.Soap.Screen;
using PX.Objects.AR;
using PX.Objects.AR.Repositories;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Objects.CS;
using PX.Objects.CM;
using PX.Objects.CM.Extensions;
using PX.Objects.SO.GraphExtensions.CarrierRates;
using PX.Objects.SO.GraphExtensions.SOOrderEntryExt;
using PX.Objects.TX;
using PX.CCProcessingBase;
using PX.Objects.Common.Extensions;
using PX.Objects.GL;
using PX.Objects.SO.Attributes;
using PX.Objects.IN;

using PX.Objects.SO;

using DalreLia.DAC.CardPresent;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.CardPresent
{
    public class VCPSOCreatePaymentExtCP : PXGraphExtension<PX.Objects.SO.GraphExtensions.SOOrderEntryExt.CreatePaymentExt, SOOrderEntry>
    {
        #region License
        /// <summary>
        /// Any exception from the license check is treated as inactive, so a failing check disables
        /// this extension instead of breaking the order screen.
        /// </summary>
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoCP>();             
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region Overrides

        #region Events
        /// <summary>
        /// Runs on each redraw of the quick payment row, so visibility is recomputed every time
        /// rather than stored.
        /// </summary>
        protected void _(Events.RowSelected<SOQuickPayment> e)
        {
            if (e.Row != null)
            {
                var row = e.Row;
                var payExt = e.Row.GetExtension<VCPSOQuickPaymentCP>();
                var payMethod = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
                var payCenter = VCPCCProcessingCenter.PK.Find(Base, row.ProcessingCenterID);
                var payMethExt = payMethod?.GetExtension<VCPPaymentMethodCP>();
                var payCenterExt = payCenter?.GetExtension<VCPCCProcessingCenterCP>();

                // Both conditions are required: for a non-refund or a non-"CCD" method, the else
                // branch always hides the terminal field.
                if (payMethod?.PaymentType == "CCD" && row.IsRefund == true)
                {
                    
                    if (payMethExt?.UsrIsAvailForCardPresent == true && payCenterExt?.UsrIxdeVoCardPresent == true)
                        PXUIFieldAttribute.SetVisible<VCPSOQuickPaymentCP.usrSelectedTerminal>(e.Cache, row, true);
                    else
                        PXUIFieldAttribute.SetVisible<VCPSOQuickPaymentCP.usrSelectedTerminal>(e.Cache, row, false);
                    // A non-blank terminal other than "xxx" means a terminal is in use, so the
                    // card field is hidden. For example, a terminal value of "xxx" or blank shows
                    // the card field and enables it.
                    if (!String.IsNullOrWhiteSpace(payExt.UsrSelectedTerminal) && payExt.UsrSelectedTerminal != "xxx")
                    {
                        PXUIFieldAttribute.SetVisible<SOQuickPayment.pMInstanceID>(e.Cache, row, false);
                    }
                    else
                    {
                        PXUIFieldAttribute.SetVisible<SOQuickPayment.pMInstanceID>(e.Cache, row, true);
                        PXUIFieldAttribute.SetEnabled<SOQuickPayment.pMInstanceID>(e.Cache, row, true);
                    }
                       
                }
                else
                {
                    PXUIFieldAttribute.SetVisible<VCPSOQuickPaymentCP.usrSelectedTerminal>(e.Cache, row, false);
                }
               
            }

        }
        /// <summary>
        /// The base handler runs first. For refunds whose method requires processing, choosing a
        /// terminal sets PMInstanceID to 0. Clearing the terminal or choosing "xxx" restores the
        /// order's card from Base.Document.Current, or null when there is no current order.
        /// </summary>
        protected void SOQuickPayment_UsrSelectedTerminal_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseObject)
        {

            if (baseObject != null)
            {
                baseObject(sender, e);
            }
            if (e.Row != null)
            {
                var row = (SOQuickPayment)e.Row;
                if (row.IsRefund == true)
                {
                    var ext = row.GetExtension<VCPSOQuickPaymentCP>();
                    // The lookup returns null for an unknown method id, which is why the
                    // null-conditional check follows.
                    PaymentMethod paymentMethod = SelectFrom<PaymentMethod>.Where<PaymentMethod.paymentMethodID.IsEqual<@P.AsString>>.View.Select(Base, row.PaymentMethodID);
                    if (paymentMethod?.ARIsProcessingRequired == true)
                    {
                        if (!String.IsNullOrWhiteSpace(ext.UsrSelectedTerminal) && ext.UsrSelectedTerminal != "xxx")
                            row.PMInstanceID = 0;
                        else
                            row.PMInstanceID = Base.Document.Current?.PMInstanceID;
                    }
                   
                }
               
            }
        }
        #endregion

        #region Delegated methods
        /// <summary>
        /// These values are set before baseMethod runs, so anything the base fill assigns to the
        /// same fields afterwards takes precedence.
        /// </summary>
        [PXOverride]
        public void FillARPayment(ARPayment arpayment, SOQuickPayment quickPayment, SOOrder document, FillARPaymentDelegate baseMethod)
        {
            var aRPaymentExt = arpayment.GetExtension<VCPARPaymentCP>();
            var quickPaymentExt = quickPayment.GetExtension<VCPSOQuickPaymentCP>();
            if (quickPayment.IsRefund == true)
            {
                arpayment.ProcessingCenterID = quickPayment.ProcessingCenterID;
                aRPaymentExt.UsrSelectedTerminal = quickPaymentExt.UsrSelectedTerminal;
                // This mirrors CreatePayment: with a terminal chosen PMInstanceID becomes 0, and
                // otherwise the quick payment's card is used.
                if (!String.IsNullOrWhiteSpace(quickPaymentExt.UsrSelectedTerminal) && quickPaymentExt.UsrSelectedTerminal != "xxx")
                {
                    arpayment.PMInstanceID = 0;
                }
                else
                {
                    arpayment.PMInstanceID = quickPayment.PMInstanceID;
                }
                arpayment.CashAccountID = quickPayment.CashAccountID;
            }
            baseMethod(arpayment, quickPayment, document);        
        }

        /// <summary>
        /// Unlike FillARPayment, the values are applied after the base method has built the
        /// payment, onto paymentEntry.Document.Current, so they override what the base set.
        /// Non-refund payments are returned unchanged.
        /// </summary>
        [PXOverride]
        public ARPaymentEntry CreatePayment(SOQuickPayment quickPayment, SOOrder document, string paymentType,
            CreatePaymentDelegate baseMethod)
        {
            var quickPaymentExt = quickPayment.GetExtension<VCPSOQuickPaymentCP>();
            var paymentEntry = baseMethod(quickPayment, document, paymentType);
            // This relies on the base leaving the new payment as the current document, and
            // aRPayment is dereferenced only for refunds.
            var aRPayment = paymentEntry.Document.Current;
            if (quickPayment.IsRefund == true)
            {
                var aRPaymentExt = aRPayment.GetExtension<VCPARPaymentCP>();
                aRPayment.ProcessingCenterID = quickPayment.ProcessingCenterID;
                aRPaymentExt.UsrSelectedTerminal = quickPaymentExt.UsrSelectedTerminal;                
                if (!String.IsNullOrWhiteSpace(quickPaymentExt.UsrSelectedTerminal) && quickPaymentExt.UsrSelectedTerminal != "xxx")
                {
                    aRPayment.PMInstanceID = 0;
                }
                else
                {
                    aRPayment.PMInstanceID = quickPayment.PMInstanceID;
                }

                aRPayment.CashAccountID = quickPayment.CashAccountID;
            }
            return paymentEntry;
        }

        #endregion
        #endregion

        #region Handler
        /// <summary>
        /// For refunds with no supplied value, this computes the terminal to display. If the row
        /// has a processing center but no terminal, it looks up the current user's default terminal
        /// for that center. It uses that terminal's Hsn when one is found, the method is available
        /// for card present, and no card is selected (PMInstanceID is null or 0). Otherwise the
        /// field becomes "xxx".
        /// </summary>
        protected void SOQuickPayment_UsrSelectedTerminal_FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e)
        {
            var row = (SOQuickPayment)e.Row;
            if (row?.IsRefund == true && e.ReturnValue == null)
            {
                var ext = row.GetExtension<VCPSOQuickPaymentCP>();
                if (!String.IsNullOrWhiteSpace(row.ProcessingCenterID) && String.IsNullOrWhiteSpace(ext.UsrSelectedTerminal))
                {
                    VCPDefaultBoltTerminal term = SelectFrom<VCPDefaultBoltTerminal>.Where<
                            VCPDefaultBoltTerminal.userID.IsEqual<@P.AsGuid>.
                            And<VCPDefaultBoltTerminal.cCProcessingCenter.IsEqual<@P.AsString>>>.View
                        .Select(Base, Base.Accessinfo.UserID, row.ProcessingCenterID);

                    PaymentMethod paymentMethod = SelectFrom<PaymentMethod>.Where<PaymentMethod.paymentMethodID.IsEqual<@P.AsString>>.View
                        .Select(base.Base, row.PaymentMethodID);
                    var paymentMethodExt = paymentMethod?.GetExtension<VCPPaymentMethodCP>();
                    if (term != null && paymentMethodExt?.UsrIsAvailForCardPresent == true && (row.PMInstanceID is null || row.PMInstanceID == 0))
                    {
                        if (e.ReturnValue != term.Hsn)
                        {
                            e.ReturnValue = term.Hsn;
                            // SetValueExt writes through the cache and raises the FieldUpdated
                            // handler above, which sets PMInstanceID to 0 as well for methods that
                            // require processing.
                            sender.SetValueExt<VCPSOQuickPaymentCP.usrSelectedTerminal>(row, term.Hsn);
                            row.PMInstanceID = 0;
                            sender.SetValueExt<SOQuickPayment.pMInstanceID>(row, row.PMInstanceID);
                        }
                    }
                    else
                    {
                        if (e.ReturnValue != "xxx")
                        {
                            e.ReturnValue = "xxx";
                            sender.SetValueExt<VCPSOQuickPaymentCP.usrSelectedTerminal>(row, "xxx");
                        }

                    }
                }
                // Also covers rows with no processing center, where the lookup above is skipped,
                // so a terminal that is still blank ends as "xxx".
                if (String.IsNullOrWhiteSpace(ext.UsrSelectedTerminal))
                {
                    e.ReturnValue = "xxx";
                    sender.SetValueExt<VCPSOQuickPaymentCP.usrSelectedTerminal>(row, e.ReturnValue);
                }
            }
        }
        /// <summary>
        /// On refunds, a new processing center makes the current card and terminal stale. Both are
        /// first nulled directly so defaulting starts from empty. The card is then re-defaulted
        /// through FieldDefaulting, and the terminal is set to null through the cache so
        /// FieldSelecting can default it again on the next display.
        /// </summary>
        protected void _(Events.FieldUpdated<SOQuickPayment.processingCenterID> e)
        {
            if (e.Row != null)
            {
                var row = (SOQuickPayment)e.Row;
                if (row.IsRefund == true)
                {
                    var ext = row.GetExtension<VCPSOQuickPaymentCP>();
                    row.PMInstanceID = null;
                    ext.UsrSelectedTerminal = null;
                    e.Cache.RaiseFieldDefaulting<SOQuickPayment.pMInstanceID>(row, out object newValue);
                    e.Cache.SetValueExt<SOQuickPayment.pMInstanceID>(row, newValue);
                    e.Cache.SetValueExt<VCPSOQuickPaymentCP.usrSelectedTerminal>(row, null);
                   
                }
            }
        }
        #endregion

        /// <summary>
        /// These delegates match the base methods' signatures, which the PXOverride methods need in
        /// order to call the base implementation.
        /// </summary>
        public delegate ARPaymentEntry CreatePaymentDelegate(SOQuickPayment quickPayment, SOOrder document, string paymentType);
        public delegate void FillARPaymentDelegate(ARPayment arpayment, SOQuickPayment quickPayment, SOOrder document);

    }
}
