/*
 * Limits which stored customer cards a sales order or its quick payment can reference, and keeps
 * cards hidden for customers set to not store cards. The custom selector builds its list through
 * PMInstanceRecords. That method first queries active cards for the customer, payment method and
 * processing center. If nothing matches, it falls back to cards used in external transactions on
 * the same order. FieldSelecting shows zero for ids outside that list, and FieldVerifying accepts
 * listed ids or zero before the base check runs. The customer graph extension locks the
 * do-not-store and cash-customer flags by administrator role and filters the customer's card list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using PX.Data;
using PX.Data.BQL;
using PX.Data.BQL.Fluent;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CS;
using PX.Objects.GL;
using PX.Objects.PM;
using PX.Objects.SO;
using PX.SM;
using static DalreLia.DACExt.VCPFeatureSetExtensions;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.VelocITDoNotStoreCard
{
    #region Attribute
    /// <summary>
    /// Selector for PMInstanceID fields on SOOrder or SOQuickPayment rows. It replaces the standard
    /// card list with the filtered list from PMInstanceRecords.
    /// </summary>
    [Serializable]
    public class PMInstanceIdSelectorAttribute : PXCustomSelectorAttribute
    {
        public PMInstanceIdSelectorAttribute()
            : base(typeof(CustomerPaymentMethod.pMInstanceID))
        {
        }

        /// <summary>
        /// True only when the id appears in the filtered card list. Any exception raised while
        /// building the list also gives false.
        /// </summary>
        public static bool ValidPMInstanceID(PXGraph graph, SOOrder so, string PaymentMethodID, string ProcessingCenterID, int? PMInstanceID)
        {
            try
            {
                return PMInstanceRecords(graph, so, PaymentMethodID, ProcessingCenterID, PMInstanceID).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains(PMInstanceID);
            }
            catch
            {
            }
            return false;
        }


        /// <summary>
        /// Data source for the selector. The table the attribute sits on decides which method,
        /// processing center and id are passed in. It reads the graph's Document and QuickPayment
        /// views, so a current order is expected.
        /// </summary>
        public virtual IEnumerable GetRecords()
        {
            SOOrder row = (SOOrder)_Graph.Views["Document"].Cache.Current;
            var ext = row.GetExtension<VCPSOOrder>();
            SOQuickPayment qpRow = (SOQuickPayment)_Graph.Views["QuickPayment"].Cache.Current;

            // On SOQuickPayment the quick payment's own method, center and id are used. Every
            // other table uses the order's method and id with the processing center stored in the
            // order extension.
            switch (BqlTable.Name)
            {
                case nameof(SOQuickPayment):
                    return PMInstanceRecords(_Graph, row, qpRow.PaymentMethodID, qpRow.ProcessingCenterID, qpRow.PMInstanceID);
                default:
                    return PMInstanceRecords(_Graph, row, row.PaymentMethodID, ext.UsrCCProcessingCenterID, row.PMInstanceID);
            }
        }

        /// <summary>
        /// The customer filter comes from the graph's current SOOrder through Current, not from the
        /// soOrder argument. The Required values bind in order: method, center, order type, order
        /// number and the literal "IxdeVo".
        /// </summary>
        public static IEnumerable PMInstanceRecords(PXGraph graph, SOOrder soOrder, string PaymentMethodID, string ProcessingCenterID, int? PMInstanceID)
        {
            var customer = Customer.PK.Find(graph, soOrder.CustomerID);
            var soOrderExt = soOrder.GetExtension<VCPSOOrder>();

            // A card passes only if it belongs to the order's customer, matches the method and
            // processing center, and is active. It must also meet one of these: the customer's
            // do-not-store flag is false or null, the card was created on this same order type and
            // number, or its center's processing type name does not contain "IxdeVo".
            var cpms = PXSelectJoin<CustomerPaymentMethod,
                    InnerJoin<PaymentMethod,
                            On<PaymentMethod.paymentMethodID,
                        Equal<CustomerPaymentMethod.paymentMethodID>>,
                        InnerJoin<Customer,
                            On<Customer.bAccountID, Equal<CustomerPaymentMethod.bAccountID>>,
                        LeftJoin<CCProcessingCenter,
                            On<CCProcessingCenter.processingCenterID, Equal<CustomerPaymentMethod.cCProcessingCenterID>>>>>,
                        Where2<Where<CustomerPaymentMethod.bAccountID, Equal<Current<SOOrder.customerID>>,
                            And<CustomerPaymentMethod.paymentMethodID, Equal<Required<SOOrder.paymentMethodID>>,
                            And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                            And<CustomerPaymentMethod.isActive, Equal<boolTrue>>>>>,
                            And<Where<VCPCustomerDNSCExt.usrDoNotStoreCreditCard, Equal<False>, 
                                    Or<VCPCustomerDNSCExt.usrDoNotStoreCreditCard, IsNull, 
                                    Or2<Where<VCPCustomerPaymentMethodExt.usrCreatedOnDocType, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocType>>, 
                                        And<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber>>>>,
                                    Or<Not<CCProcessingCenter.processingTypeName, Contains<Required<CCProcessingCenter.processingTypeName>>>>>>>>>>
                        .Config
                        .Select(graph,PaymentMethodID,ProcessingCenterID, soOrder?.OrderType, soOrder?.OrderNbr, "IxdeVo");

            // Fallback when no card passes the first query. It collects cards from external
            // transactions whose original document is the current order, newest transaction first,
            // and keeps only those on the order extension's processing center. There is no
            // de-duplication, so a card used by two such transactions appears twice.
            if (cpms.Count == 0)
            {
                List<CustomerPaymentMethod> list = PXSelectJoin<ExternalTransaction,
                InnerJoin<CCProcTran, On<CCProcTran.transactionID, Equal<ExternalTransaction.transactionID>>,
                InnerJoin<CustomerPaymentMethod, On<CustomerPaymentMethod.pMInstanceID, Equal<CCProcTran.pMInstanceID>>>>,
                Where<ExternalTransaction.origRefNbr, Equal<Current<SOOrder.orderNbr>>,
                  And<Where<ExternalTransaction.origDocType, Equal<Current<SOOrder.orderType>>>>>,
                OrderBy<Desc<ExternalTransaction.transactionID>>>
                    .Config
                    .Select(graph)
                    .RowCast<CustomerPaymentMethod>()
                    .Where(r => r.CCProcessingCenterID == soOrderExt.UsrCCProcessingCenterID)
                    .ToList();
                // Debug.Print is conditional on the DEBUG symbol, so release builds drop this
                // call.
                Debug.Print("External Card Count: {0}", list.Count);

                return list;
            }
            else
                return cpms;
        }

        /// <summary>
        /// Runs the base formatting first, then checks the value against the filtered list only
        /// when the payment method's type is "CCD". For example, a stored id of 57 that is not in
        /// the list is shown as 0, while the row itself keeps 57. When no payment method is found,
        /// the value is left alone.
        /// </summary>
        public override void FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e)
        {
            base.FieldSelecting(sender, e);
            if (e.Row != null)
            {
                switch (e.Row.GetType().Name)
                {
                    case nameof(SOOrder):
                        SOOrder so = (SOOrder)e.Row;
                        var ext = so.GetExtension<VCPSOOrder>();
                        PaymentMethod pm = VCPPaymentMethod.PK.Find(_Graph, so.PaymentMethodID);
                        if (pm?.PaymentType == "CCD")
                        {
                            if (!PMInstanceRecords(_Graph, so, so.PaymentMethodID, ext.UsrCCProcessingCenterID, so.PMInstanceID).
                                RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.ReturnValue))
                                e.ReturnValue = 0;
                        }
                        break;
                    case nameof(SOQuickPayment):
                        // Quick-payment rows have no order of their own, so the order comes from
                        // Document.Current. This cast requires the graph to be SOOrderEntry.
                        so = ((SOOrderEntry)_Graph).Document.Current;
                        ext = so.GetExtension<VCPSOOrder>();
                        SOQuickPayment qp = (SOQuickPayment)e.Row;
                        pm = VCPPaymentMethod.PK.Find(_Graph, qp.PaymentMethodID);
                        if (pm?.PaymentType == "CCD")
                        {
                            if (!PMInstanceRecords(_Graph, so, qp.PaymentMethodID, qp.ProcessingCenterID, qp.PMInstanceID).
                                RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.ReturnValue))
                                e.ReturnValue = 0;
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Returns early when the new PMInstanceID is 0 or in the filtered list; any other id goes
        /// through base verification, which rejects an id outside the list.
        /// </summary>
        public override void FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e)
        {
            if (e.Row != null)
            {
                switch (e.Row.GetType().Name)
                {
                    // For an order row the list is built from the order's method and the
                    // extension's processing center, the same inputs GetRecords uses for this
                    // table.
                    case nameof(SOOrder):
                        SOOrder so = (SOOrder)e.Row;
                        var ext = so.GetExtension<VCPSOOrder>();

                        if (so !=null && (int?)e.NewValue == 0 || PMInstanceRecords(_Graph, so, so.PaymentMethodID, ext.UsrCCProcessingCenterID, so.PMInstanceID).
                                        RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.NewValue))
                            return;
                        break;
                    case nameof(SOQuickPayment):
                        // A quick payment is checked against the current order's customer but with
                        // its own method and processing center.
                        so = ((SOOrderEntry)_Graph).Document.Current;
                        ext = so.GetExtension<VCPSOOrder>();
                        SOQuickPayment qp = (SOQuickPayment)e.Row;
                        if (qp != null && (int?)e.NewValue == 0 || PMInstanceRecords(_Graph, so, qp.PaymentMethodID, qp.ProcessingCenterID, qp.PMInstanceID).
                                        RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.NewValue))
                            return;
                        break;
                    default:
                        break;
                }
            }
            // Reached for rows of other types and for ids that did not return early.
            base.FieldVerifying(sender, e);
        }
    }
    #endregion

    #region CustomerMaint
    /// <summary>
    /// CustomerMaint Graph extension to enable/disable Do not store credit card in Customer 
    /// </summary>
    public class VCPCustomerMaintDNSCExt : PXGraphExtension<CustomerMaint>
    {       
        /// <summary>
        /// IsActive method
        /// </summary>
        public static bool IsActive()
        {
            // The extension is active only when the license check succeeds. An exception from that
            // check counts as inactive.
            try
            {
                return Licensing.LicenseActive<usrIxdeVoDoNotStoreCard>();
            }
            catch { }
            return false;
        }

        /// <summary>
        /// userAdminRole constant for administrator role
        /// </summary>
        public class Administrator : PX.Data.BQL.BqlType<PX.Data.BQL.IBqlString, string>.Constant<Administrator>
        {
            /// <summary>
            /// BQL string constant matched against UsersInRoles.rolename in the role query below.
            /// </summary>
            public Administrator(): base("Administrator")
            { }
        }

        /// <summary>
        /// userAdminRole selecting user with Administrator Role
        /// </summary>
        public PXSetup<UsersInRoles> useradminRole;
        /// <summary>
        /// Selects the UsersInRoles row linking the current user to the Administrator role.
        /// RowSelected treats a non-null useradminRole.Current as membership in that role.
        /// </summary>
        public IEnumerable userAdminRole()
        {
                return PXSelect<UsersInRoles,
                    Where<UsersInRoles.username, Equal<Current<AccessInfo.userName>>,
                    And<UsersInRoles.rolename, Equal<Administrator>>>>
                    .Select(Base);
        }
        /// <summary>
        /// Method to set enable/disable on doNotStoreCreditCard and CashCustomer with user roles
        /// </summary>
        protected void Customer_RowSelected(PXCache cache, PXRowSelectedEventArgs e)
        {
            // Do-not-store can be edited only while the customer is not a cash customer. Cash
            // customer stays editable for administrators, and for anyone else only while it is
            // off. For example, a non-administrator viewing a cash customer finds both fields
            // locked.
            Customer row = (Customer)e.Row;
            if (row != null)
            {
                var ext = row.GetExtension<VCPBAccountDNSCExt>();
                PXUIFieldAttribute.SetEnabled<VCPBAccountDNSCExt.usrDoNotStoreCreditCard>(cache, row, ext.UsrCashCustomer != true);
                PXUIFieldAttribute.SetEnabled<VCPBAccountDNSCExt.usrCashCustomer>(cache, row, useradminRole.Current != null || ext.UsrCashCustomer != true);
            }
        }

        protected void Customer_UsrCashCustomer_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e)
        {
            Customer row = (Customer)e.Row;
            if (row != null)
            {
                var ext = row.GetExtension<VCPBAccountDNSCExt>();
                // Turning cash customer on forces do-not-store on, which RowSelected then locks.
                // Turning it off leaves do-not-store unchanged.
                if(ext.UsrCashCustomer == true)
                {
                    ext.UsrDoNotStoreCreditCard = true;
                }
            }
            
        }

        /// <summary>
        /// Method to select cards associated to customer 
        /// </summary>
        public virtual IEnumerable PaymentMethods()
        {
            // Rows with a null BAccountID are included along with the current customer's rows, as
            // long as isActive is not null.
            PXSelectBase<CustomerPaymentMethodInfo> paymentmethods = new
               PXSelect<CustomerPaymentMethodInfo,
                   Where2<Where<CustomerPaymentMethodInfo.bAccountID, Equal<Current<Customer.bAccountID>>,
                          Or<CustomerPaymentMethodInfo.bAccountID, IsNull>>,
                       And<CustomerPaymentMethodInfo.isActive, IsNotNull>>>(Base);
            // When there is no current customer the extension is null, and the do-not-store test
            // below then treats the customer as not restricted.
            var ext = Base.CurrentCustomer.Current?.GetExtension<VCPBAccountDNSCExt>();
            foreach (PXResult<CustomerPaymentMethodInfo> res in paymentmethods.Select())
            {
                CustomerPaymentMethodInfo info = res;
                // Each row needs separate lookups for its card and its payment method to decide
                // whether it is shown.
                CustomerPaymentMethod cpm = PXSelect<CustomerPaymentMethod, 
                    Where<CustomerPaymentMethod.pMInstanceID,
                    Equal<Required<CustomerPaymentMethod.pMInstanceID>>>>.Select(Base, info.PMInstanceID);
                PaymentMethod pm = PXSelect<PaymentMethod,
                    Where<PaymentMethod.paymentMethodID,
                    Equal<Required<PaymentMethod.paymentMethodID>>>>.Select(Base, info.PaymentMethodID);
                // A customer card is listed unless do-not-store is on and its payment method
                // requires processing.
                if (info.PMInstanceID == cpm?.PMInstanceID && (ext?.UsrDoNotStoreCreditCard != true || pm.ARIsProcessingRequired != true))
                {
                    yield return info;
                }
                else if (info.BAccountID == null)
                {
                    yield return info;
                }
            }
        }
    }
    #endregion
}
