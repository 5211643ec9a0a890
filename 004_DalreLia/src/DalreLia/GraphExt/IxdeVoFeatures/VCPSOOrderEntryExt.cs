/*
 * Picks a credit-card processing center, stored card and cash account for sales orders and their
 * quick payments, and adds a "New Card" action. Changing a payment method clears the processing
 * center and stored card, then defaults the center again. Each later field update defaults the
 * next field: center, then stored card, then cash account. The cash account takes the branch's
 * card cash account when the chosen center matches the branch's center. The two
 * GetCCProcessingCenterID overloads search for a center in this order: customer default card
 * (orders only), warehouse, branch company, organization, then the payment method's default
 * center. "New Card" saves the order and opens a customer payment method record, tagged with the
 * order, in a popup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PX.Data;
using PX.Data.BQL.Fluent;
using PX.Common;
using PX.Data.Searches;
using PX.TM;
using PX.Objects.AR;
using PX.Objects.AR.BQL;
using PX.Objects.AR.CustomerStatementProcessing;
using PX.Objects.CA;
using PX.Objects.CM.Extensions;
using PX.Objects.Common;
using PX.Objects.Common.Bql;
using PX.Objects.Common.Discount;
using PX.Objects.Common.Discount.Attributes;
using PX.Objects.Common.Discount.Mappers;
using PX.Objects.CR;
using PX.Objects.CS;
using PX.Objects.CT;
using PX.Objects.EP;
using PX.Objects.EP.Standalone;
using PX.Objects.FS;
using PX.Objects.FS.DAC.Projections;
using PX.Objects.FS.Extensions.SO;
using PX.Objects.GL;
using PX.Objects.GL.DAC;
using PX.Objects.IN;
using PX.Objects.PO.LSPOLine;
using PX.Objects.SO.GraphExtensions.SalesOrderEntryExt;
using PX.Objects.SO.GraphExtensions.SalesOrderEntryExt.UI;
using PX.Objects.IN.InventoryRelease;
using DalreLia.DACExt.IxdeVoFeatures;
using VCPSOOrder = DalreLia.DACExt.IxdeVoFeatures.VCPSOOrder;
using CR = PX.Objects.CR;
namespace DalreLia.GraphExt.IxdeVoFeatures
{
    /// <summary>
    /// Graph extension on the sales order entry graph. IsActive turns it on or off as a whole.
    /// </summary>
    public class VCPSOOrderEntryExt : PXGraphExtension<PX.Objects.SO.SOOrderEntry>
    {
        /// <summary>
        /// Toolbar action bound to newCard. SOOrder_RowSelected shows it only for "CCD" payment
        /// methods, and enables it only when a processing center is set.
        /// </summary>
        public PXAction<PX.Objects.SO.SOOrder> NewCard;

        /// <summary>
        /// Needs a positive unpaid balance and a saved order. It clears the order's stored card,
        /// saves, and then ends by throwing a popup redirect to a new customer payment method.
        /// Closing the popup counts as Cancel.
        /// </summary>
        [PXUIField(DisplayName = "New Card", MapViewRights = PXCacheRights.Select, MapEnableRights = PXCacheRights.Update, Visible = true)]
        [PXButton(ImageKey = PX.Web.UI.Sprite.Main.AddNew, OnClosingPopup = PXSpecialButtonType.Cancel, CommitChanges = true)]

        public virtual void newCard()
        {
            Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();

            // RaiseExceptionHandling only attaches an error to the field and does not stop the
            // method. A zero or negative balance still goes on to the checks below.
            if (Base.Document.Current.CuryUnpaidBalance <= 0)
                Base.Document.Cache.RaiseExceptionHandling<PX.Objects.SO.SOOrder.curyUnpaidBalance>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));

            // An order number of "<NEW>" means the order has not been saved yet. The user only
            // gets a warning and no card record is created.
            if (Base.Document.Current.OrderNbr.Trim() == "<NEW>".Trim())
                Base.Document.View.Ask("Warning", "Save the Payment before Capture CC Payments.", MessageButtons.OK);
            else
            {
                if (Base.Document.Current.CuryUnpaidBalance > 0)
                {
                    // The stored card is cleared and the order saved before the card screen opens.
                    // The saved order then has no card selected, and its number is final before it
                    // is copied onto the card.
                    Base.Document.Current.PMInstanceID = null;
                    Base.Document.Update(Base.Document.Current);
                    Base.Save.Press();
                    // A separate graph holds the new card. The record is inserted into its cache,
                    // not saved here, so the popup screen decides whether it is kept.
                    var graph = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
                    var customerPaymentMethod = new CustomerPaymentMethod { BAccountID = Base.Document.Current.CustomerID };
                    customerPaymentMethod = (CustomerPaymentMethod)graph.CustomerPaymentMethod.Cache.Insert(customerPaymentMethod);
                    // A null processing center or payment method becomes an empty string rather
                    // than null on the new card.
                    customerPaymentMethod.CCProcessingCenterID = Base.Document.Current?.GetExtension<VCPSOOrder>()?.UsrCCProcessingCenterID ?? string.Empty;
                    customerPaymentMethod.PaymentMethodID = Base.Document.Current.PaymentMethodID ?? string.Empty;

                    // Records the order type and number that the card was created from.
                    var customerPaymentMethodExt = customerPaymentMethod.GetExtension<DalreLia.DACExt.IxdeVoFeatures.VCPCustomerPaymentMethodExt>();
                    customerPaymentMethodExt.UsrCreatedOnDocType = Base.Document.Current.OrderType;
                    customerPaymentMethodExt.UsrCreatedOnDocNumber = Base.Document.Current.OrderNbr;
                    graph.CustomerPaymentMethod.Update(customerPaymentMethod);
                    // Sets the "SONewCard" context slot to true just before the popup opens.
                    PXContext.SetSlot<bool>("SONewCard", true);
                    // Throwing the redirect is how the popup opens, so nothing after this line in
                    // the method runs.
                    throw new PXPopupRedirectException(graph, "New Card", true);
                }
                // Reached only when the unpaid balance is zero or negative. It repeats the same
                // field error.
                Base.Document.Cache.RaiseExceptionHandling<PX.Objects.SO.SOOrder.curyUnpaidBalance>(Base.Document.Current, null, new PXException("Please Enter Payment Amount."));
            }
        }

        /// <summary>
        /// The extension is active only when the feature licence check returns true. Any exception
        /// from the check counts as inactive instead of breaking the graph.
        /// </summary>
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Runs the base defaulting first and only overrides it when that left no value. Example:
        /// the order's center is "X", the branch's business account has UsrProcessingCenter "X" and
        /// a card cash account, and the base gave null. The result is the branch's card cash
        /// account.
        /// </summary>
        protected void _(PX.Data.Events.FieldDefaulting<PX.Objects.SO.SOOrder.cashAccountID> e, PXFieldDefaulting baseMethod)
        {
            baseMethod?.Invoke(e.Cache, e.Args);

            if (e.Row is PX.Objects.SO.SOOrder soOrder)
            {
                var soOrder_VCP = soOrder.GetExtension<VCPSOOrder>();

                // Branch, then the branch's business account. A missing branch makes companyBranch
                // null, so the condition below fails and the base value stands.
                var selectedBranch = PX.Objects.GL.Branch.PK.Find(Base, soOrder.BranchID);
                var companyBranch = PX.Objects.CR.BAccount.PK.Find(Base, selectedBranch?.BAccountID);

                var companyBranch_VCP = companyBranch?.GetExtension<VCPBAccountExt>();

                // Needs a payment method, a non-blank order center equal to the branch center, no
                // base default, and a card cash account on the branch.
                if (!string.IsNullOrWhiteSpace(soOrder.PaymentMethodID) && !string.IsNullOrWhiteSpace(soOrder_VCP?.UsrCCProcessingCenterID) && soOrder_VCP?.UsrCCProcessingCenterID == companyBranch_VCP?.UsrProcessingCenter && e.NewValue == null && companyBranch_VCP?.UsrCCCashAccountID != null)
                {
                    e.NewValue = companyBranch_VCP.UsrCCCashAccountID;
                }
            }
        }

        /// <summary>
        /// Same rule as the order's cash account, applied to the quick payment's own payment method
        /// and processing center.
        /// </summary>
        protected void _(PX.Data.Events.FieldDefaulting<PX.Objects.SO.SOQuickPayment.cashAccountID> e, PXFieldDefaulting baseMethod)
        {
            baseMethod?.Invoke(e.Cache, e.Args);
            if (e.Row is PX.Objects.SO.SOQuickPayment soQuickPayment)
            {
                // The quick payment's branch is taken from the order currently shown on the
                // screen.
                var soOrder = Base.Document.Current;

                var selectedBranch = PX.Objects.GL.Branch.PK.Find(Base, soOrder.BranchID);
                var companyBranch = PX.Objects.CR.BAccount.PK.Find(Base, selectedBranch?.BAccountID);

                var companyBranch_VCP = companyBranch?.GetExtension<VCPBAccountExt>();
                if (!string.IsNullOrWhiteSpace(soQuickPayment.PaymentMethodID) && !string.IsNullOrWhiteSpace(soQuickPayment.ProcessingCenterID) && soQuickPayment?.ProcessingCenterID == companyBranch_VCP?.UsrProcessingCenter && e.NewValue == null && companyBranch_VCP?.UsrCCCashAccountID != null)
                {
                    e.NewValue = companyBranch_VCP.UsrCCCashAccountID;
                }
            }
        }

        #region  Events 

        #region FieldUpdated
        /// <summary>
        /// A new payment method makes the old center and card invalid, so both are cleared and
        /// rebuilt.
        /// </summary>
        protected void _(PX.Data.Events.FieldUpdated<PX.Objects.SO.SOOrder.paymentMethodID> e)
        {
            if (e.Row is PX.Objects.SO.SOOrder soOrder)
            {
                var soOrder_VCP = soOrder.GetExtension<VCPSOOrder>();

                // The center must be emptied before defaulting, because GetCCProcessingCenterID
                // returns "" when the order already has a center.
                soOrder_VCP.UsrCCProcessingCenterID = null;
                soOrder.PMInstanceID = null;
                // SetValueExt raises FieldUpdated for the center, and the handler for that event
                // then defaults the stored card and the cash account.
                e.Cache.RaiseFieldDefaulting<VCPSOOrder.usrCCProcessingCenterID>(soOrder, out var newValue);
                e.Cache.SetValueExt<VCPSOOrder.usrCCProcessingCenterID>(soOrder, newValue);
            }
        }

        /// <summary>
        /// Same reset for the quick payment. Clearing ProcessingCenterID lets the quick payment
        /// overload of GetCCProcessingCenterID search again.
        /// </summary>
        protected void _(PX.Data.Events.FieldUpdated<PX.Objects.SO.SOQuickPayment.paymentMethodID> e)
        {
            if (e.Row is PX.Objects.SO.SOQuickPayment soQuickPayment)
            {
                soQuickPayment.ProcessingCenterID = null;
                soQuickPayment.PMInstanceID = null;
                e.Cache.RaiseFieldDefaulting<PX.Objects.SO.SOQuickPayment.processingCenterID>(soQuickPayment, out var newValue);
                e.Cache.SetValueExt<PX.Objects.SO.SOQuickPayment.processingCenterID>(soQuickPayment, newValue);
            }
        }

        /// <summary>
        /// A new center re-defaults the stored card. Setting the card raises its own FieldUpdated,
        /// which re-defaults the cash account.
        /// </summary>
        protected void _(PX.Data.Events.FieldUpdated<VCPSOOrder.usrCCProcessingCenterID> e)
        {
            if (e.Row is PX.Objects.SO.SOOrder soOrder)
            {
                soOrder.PMInstanceID = null;
                e.Cache.RaiseFieldDefaulting<PX.Objects.SO.SOOrder.pMInstanceID>(soOrder, out var newValue);
                e.Cache.SetValueExt<PX.Objects.SO.SOOrder.pMInstanceID>(soOrder, newValue);
            }
        }

        /// <summary>
        /// Quick payment counterpart. Setting PMInstanceID here leads to
        /// SOQuickPayment_PMInstanceID_FieldUpdated.
        /// </summary>
        protected void _(PX.Data.Events.FieldUpdated<PX.Objects.SO.SOQuickPayment.processingCenterID> e)
        {
            if (e.Row is PX.Objects.SO.SOQuickPayment soQuickPayment)
            {
                soQuickPayment.PMInstanceID = null;
                e.Cache.RaiseFieldDefaulting<PX.Objects.SO.SOQuickPayment.pMInstanceID>(soQuickPayment, out var newValue);
                e.Cache.SetValueExt<PX.Objects.SO.SOQuickPayment.pMInstanceID>(soQuickPayment, newValue);
            }
        }

        /// <summary>
        /// Handles the quick payment's stored card. A cash account already set is kept, and only an
        /// empty one is defaulted again.
        /// </summary>
        protected void SOQuickPayment_PMInstanceID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseMethod)
        {
            if (e.Row is PX.Objects.SO.SOQuickPayment soQuickPayment)
            {
                //forcing cash account default update
                if (!soQuickPayment.CashAccountID.HasValue)
                {
                    sender.RaiseFieldDefaulting<PX.Objects.SO.SOQuickPayment.cashAccountID>(soQuickPayment, out var cashAccountID);
                    sender.SetValueExt<PX.Objects.SO.SOQuickPayment.cashAccountID>(soQuickPayment, cashAccountID);
                }
                // NewCard is true when a center is set but no stored card is chosen. Example:
                // center "X" with PMInstanceID null gives true, and a blank center gives false.
                soQuickPayment.NewCard = !string.IsNullOrWhiteSpace(soQuickPayment.ProcessingCenterID) && !soQuickPayment.PMInstanceID.HasValue;
                // SetValue writes the flag without raising field events.
                sender.SetValue<PX.Objects.SO.SOQuickPayment.newCard>(soQuickPayment, soQuickPayment.NewCard);
            }
        }

        /// <summary>
        /// A new stored card re-defaults the order's cash account. This runs the cashAccountID
        /// defaulting handler above, which can pick the branch card account.
        /// </summary>
        protected void _(PX.Data.Events.FieldUpdated<PX.Objects.SO.SOOrder.pMInstanceID> e)
        {
            if (e.Row is PX.Objects.SO.SOOrder soOrder)
            {
                e.Cache.RaiseFieldDefaulting<PX.Objects.SO.SOOrder.cashAccountID>(soOrder, out var cashAccountID);
                e.Cache.SetValueExt<PX.Objects.SO.SOOrder.cashAccountID>(soOrder, cashAccountID);
            }
        }
        #endregion

        #region FieldDefaulting
        /// <summary>
        /// Defaults the order's center through the order-only lookup.
        /// </summary>
        protected void _(PX.Data.Events.FieldDefaulting<VCPSOOrder.usrCCProcessingCenterID> e)
        {
            if (e.Row is PX.Objects.SO.SOOrder soOrder)
            {
                e.NewValue = GetCCProcessingCenterID(Base, soOrder);
            }
        }

        /// <summary>
        /// Only "CCD" payment methods get a center. A non-blank center on the order is copied;
        /// otherwise the quick payment lookup runs.
        /// </summary>
        protected void _(PX.Data.Events.FieldDefaulting<PX.Objects.SO.SOQuickPayment.processingCenterID> e)
        {
            if (e.Row is PX.Objects.SO.SOQuickPayment soQuickPayment)
            {
                var soOrder = Base.Document.Current;
                var paymentMethod = VCPPaymentMethod.PK.Find(Base, soQuickPayment.PaymentMethodID);
                if (paymentMethod?.PaymentType == "CCD")
                {
                    var soOrder_VCP = soOrder.GetExtension<VCPSOOrder>();
                    e.NewValue = string.IsNullOrWhiteSpace(soOrder_VCP.UsrCCProcessingCenterID) ? GetCCProcessingCenterID(Base, soOrder, soQuickPayment) : soOrder_VCP.UsrCCProcessingCenterID;
                }
            }
        }
        #endregion

        #region RowSelected
        /// <summary>
        /// Runs the base RowSelected first, then sets visibility from the order's payment method
        /// type.
        /// </summary>
        protected void SOOrder_RowSelected(PXCache sender, PXRowSelectedEventArgs e, PXRowSelected BaseObject)
        {
            BaseObject?.Invoke(sender, e);
            if (e.Row is PX.Objects.SO.SOOrder soOrder)
            {
                var soOrder_VCP = soOrder.GetExtension<VCPSOOrder>();
                var paymentMethod = VCPPaymentMethod.PK.Find(Base, soOrder.PaymentMethodID);
                if (paymentMethod?.PaymentType == "CCD")
                {
                    NewCard.SetVisible(true);
                    PXUIFieldAttribute.SetVisible<VCPSOOrder.usrCCProcessingCenterID>(sender, soOrder, true);
                    // The action stays disabled until a processing center has been chosen.
                    NewCard.SetEnabled(!string.IsNullOrWhiteSpace(soOrder_VCP.UsrCCProcessingCenterID));
                }
                else
                {
                    NewCard.SetVisible(false);
                    PXUIFieldAttribute.SetVisible<VCPSOOrder.usrCCProcessingCenterID>(sender, soOrder, false);
                }
            }
        }
        #endregion
        #endregion

        #region Logic
        /// <summary>
        /// Returns "" when the order is null, has no payment method, already has a center, or has a
        /// payment type other than "CCD". Otherwise it returns the first center found, in lookup
        /// order.
        /// </summary>
        public static string GetCCProcessingCenterID(PXGraph Base, PX.Objects.SO.SOOrder soOrder)
        {
            var defaultResult = "";
            if (soOrder is not null)
            {
                var soOrder_VCP = soOrder.GetExtension<VCPSOOrder>();
                if (!string.IsNullOrWhiteSpace(soOrder.PaymentMethodID) && string.IsNullOrWhiteSpace(soOrder_VCP.UsrCCProcessingCenterID))
                {
                    var paymentMethod = VCPPaymentMethod.PK.Find(Base, soOrder.PaymentMethodID);
                    if (paymentMethod?.PaymentType == "CCD")
                    {
                        // First choice is the processing center of the customer's default card for
                        // this payment method.
                        var customerPaymentMethod = VCPCustomerPaymentMethodExt.Default.Find(Base, soOrder.CustomerID, paymentMethod.PaymentMethodID);
                        if (customerPaymentMethod is not null)
                        {
                            return customerPaymentMethod.CCProcessingCenterID;
                        }

                        //Warehouse/Location
                        if (soOrder.DefaultSiteID is not null)
                        {
                            // Second choice is the warehouse's center. It is used only if a
                            // center-to-payment-method link exists for it.
                            var site = INSite.PK.Find(Base, soOrder.DefaultSiteID.GetValueOrDefault());
                            if (site is not null)
                            {
                                var site_VCP = site.GetExtension<VCPINSiteExt>();
                                if (!string.IsNullOrWhiteSpace(site_VCP.UsrProcessingCenter))
                                {
                                    var ccProcessingCenter = CCProcessingCenterPmntMethod.PK.Find(Base, site_VCP.UsrProcessingCenter, paymentMethod.PaymentMethodID);
                                    if (ccProcessingCenter is not null)
                                        return site_VCP.UsrProcessingCenter;
                                }
                            }
                        }

                        // Missing branch or business account IDs fall back to 0, so the lookup
                        // finds nothing instead of failing.
                        var selectedBranch = PX.Objects.GL.Branch.PK.Find(Base, soOrder.BranchID.GetValueOrDefault());
                        var company = PX.Objects.CR.BAccount2.PK.Find(Base, selectedBranch?.BAccountID ?? 0);
                        if (company is not null)
                        {
                            var company_VCP = company?.GetExtension<VCPBAccountExt>();
                            // If the branch company has a center that is not linked to the payment
                            // method, the organization is skipped and the lookup goes to the
                            // default center.
                            if (!string.IsNullOrWhiteSpace(company_VCP.UsrProcessingCenter))
                            {
                                var ccProcessingCenter = CCProcessingCenterPmntMethod.PK.Find(Base, company_VCP.UsrProcessingCenter, paymentMethod.PaymentMethodID);
                                if (ccProcessingCenter is not null)
                                    return company_VCP?.UsrProcessingCenter;
                            }

                            //Branch/Organization
                            else
                            {
                                // Reached only when the branch company has no center. The
                                // organization's business account is read first as BAccount, and
                                // as BAccount2 if that lookup returns null.
                                var organization = PX.Objects.GL.DAC.Organization.PK.Find(Base, selectedBranch?.OrganizationID ?? 0);

                                var companyOrganization = CR.BAccount.PK.Find(Base, organization.BAccountID ?? 0);
                                company = PX.Objects.CR.BAccount2.PK.Find(Base, organization?.BAccountID ?? 0);
                                var companyOrganization_VCP = companyOrganization?.GetExtension<VCPBAccountExt>() ?? company.GetExtension<VCPBAccountExt>();

                                if (!string.IsNullOrWhiteSpace(companyOrganization_VCP?.UsrProcessingCenter))
                                {
                                    var ccProcessingCenter = CCProcessingCenterPmntMethod.PK.Find(Base, companyOrganization_VCP.UsrProcessingCenter, paymentMethod.PaymentMethodID);
                                    if (ccProcessingCenter is not null)
                                        return companyOrganization_VCP.UsrProcessingCenter;
                                }
                            }
                        }

                        // Last choice is the center marked as default for this payment method.
                        var defaultCenter = VCPCCProcessingCenterPmntMethod.Default.Find(Base, paymentMethod.PaymentMethodID, true);
                        if (defaultCenter is not null)
                        {
                            return defaultCenter.ProcessingCenterID;
                        }
                    }
                }
            }
            // An empty string rather than null means no center was found.
            return defaultResult;
        }

        /// <summary>
        /// Quick payment version. The guard uses the quick payment's method and center, while the
        /// warehouse and branch come from the order. There is no customer default card step.
        /// </summary>
        public static string GetCCProcessingCenterID(PXGraph Base, PX.Objects.SO.SOOrder soOrder, PX.Objects.SO.SOQuickPayment soQuickPayment)
        {
            var defaultResult = "";
            if (soQuickPayment is not null)
            {
                if (!string.IsNullOrWhiteSpace(soQuickPayment.PaymentMethodID) && string.IsNullOrWhiteSpace(soQuickPayment.ProcessingCenterID))
                {
                    var paymentMethod = VCPPaymentMethod.PK.Find(Base, soQuickPayment.PaymentMethodID);
                    if (paymentMethod?.PaymentType == "CCD")
                    {
                        //Warehouse/Location
                        if (soOrder.DefaultSiteID is not null)
                        {
                            // Warehouse center, used only if it is linked to the quick payment's
                            // payment method.
                            var site = INSite.PK.Find(Base, soOrder.DefaultSiteID.GetValueOrDefault());
                            if (site is not null)
                            {
                                var site_VCP = site.GetExtension<VCPINSiteExt>();
                                if (!string.IsNullOrWhiteSpace(site_VCP.UsrProcessingCenter))
                                {
                                    var ccProcessingCenter = CCProcessingCenterPmntMethod.PK.Find(Base, site_VCP.UsrProcessingCenter, paymentMethod.PaymentMethodID);
                                    if (ccProcessingCenter is not null)
                                        return site_VCP.UsrProcessingCenter;
                                }
                            }
                        }

                        var selectedBranch = PX.Objects.GL.Branch.PK.Find(Base, soOrder.BranchID.GetValueOrDefault());
                        var company = PX.Objects.CR.BAccount2.PK.Find(Base, selectedBranch?.BAccountID ?? 0);
                        if (company is not null)
                        {
                            var company_VCP = company?.GetExtension<VCPBAccountExt>();
                            // As in the order version, a branch center that is not linked to the
                            // payment method skips the organization step.
                            if (!string.IsNullOrWhiteSpace(company_VCP.UsrProcessingCenter))
                            {
                                var ccProcessingCenter = CCProcessingCenterPmntMethod.PK.Find(Base, company_VCP.UsrProcessingCenter, paymentMethod.PaymentMethodID);
                                if (ccProcessingCenter is not null)
                                    return company_VCP?.UsrProcessingCenter;
                            }

                            //Branch/Organization
                            else
                            {
                                // Organization fallback, reached only when the branch company has
                                // no center.
                                var organization = PX.Objects.GL.DAC.Organization.PK.Find(Base, selectedBranch?.OrganizationID ?? 0);

                                var companyOrganization = CR.BAccount.PK.Find(Base, organization.BAccountID ?? 0);
                                company = PX.Objects.CR.BAccount2.PK.Find(Base, organization?.BAccountID ?? 0);
                                var companyOrganization_VCP = companyOrganization?.GetExtension<VCPBAccountExt>() ?? company.GetExtension<VCPBAccountExt>();

                                if (!string.IsNullOrWhiteSpace(companyOrganization_VCP?.UsrProcessingCenter))
                                {
                                    var ccProcessingCenter = CCProcessingCenterPmntMethod.PK.Find(Base, companyOrganization_VCP.UsrProcessingCenter, paymentMethod.PaymentMethodID);
                                    if (ccProcessingCenter is not null)
                                        return companyOrganization_VCP.UsrProcessingCenter;
                                }
                            }
                        }

                        // Default center for the payment method. If there is none, "" is returned
                        // below.
                        var defaultCenter = VCPCCProcessingCenterPmntMethod.Default.Find(Base, paymentMethod.PaymentMethodID, true);
                        if (defaultCenter is not null)
                        {
                            return defaultCenter.ProcessingCenterID;
                        }
                    }
                }
            }
            return defaultResult;
        }


        #endregion
    }

}
