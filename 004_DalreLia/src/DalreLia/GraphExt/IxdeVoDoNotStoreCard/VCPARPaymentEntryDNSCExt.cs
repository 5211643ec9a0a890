/*
 * Limits which stored customer payment methods an AR payment can use when its customer has the
 * do-not-store-card flag set. The extension runs only when a licensed feature check succeeds. It
 * merges a custom selector onto PMInstanceID, defaults that field to 0 for flagged customers, and
 * fills in a cash account when the card changes and none is set. The nested selector builds the
 * allowed list in PMInstanceRecords. GetRecords, FieldSelecting, FieldVerifying and
 * ValidPMInstanceID all reuse that list, so the lookup, the displayed value and validation all
 * agree on which cards count as allowed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using PX.Data;
using PX.Data.BQL.Fluent;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;

using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.GraphExt.IxdeVoDoNotStoreCard
{
    public class VCPARPaymentEntryDNSCExt : PXGraphExtension<ARPaymentEntry>
    {
        /// <summary>
        /// Any exception raised by the license check is treated as an inactive feature, so the
        /// extension stays off.
        /// </summary>
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Merge keeps the field's other attributes and only adds or overrides the selector, so the
        /// DAC's type and UI settings stay in force.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PMInstanceIdSelector(DescriptionField = typeof(CustomerPaymentMethod.descr))]
        protected virtual void ARPayment_PMInstanceID_CacheAttached(PXCache cache)
        {
        }

        /// <summary>
        /// For a flagged customer, the field defaults to 0 and the event is cancelled without
        /// calling the base handler, so no stored card is picked automatically. For other
        /// customers, the base defaulting runs.
        /// </summary>
        protected void ARPayment_PMInstanceID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e, PXFieldDefaulting BaseObject)
        {
            ARPayment row;
            if ((row = e.Row as ARPayment) != null) {	
                Customer customer = Customer.PK.Find(Base, row.CustomerID);
                VCPCustomerDNSCExt customerExt = customer?.GetExtension<VCPCustomerDNSCExt>();
				if (customerExt?.UsrDoNotStoreCreditCard ?? false) 
                {
                    e.NewValue = 0;
                    e.Cancel = true;
                    return;
                }

				BaseObject?.Invoke(sender, e);
			}
		}
        /// <summary>
        /// The base handler is not called here. When a card is chosen on a payment that has no cash
        /// account yet, this handler derives one.
        /// </summary>
        protected void ARPayment_PMInstanceID_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e, PXFieldUpdated baseMethod)
        {
            if (e.Row != null)
            {
                ARPayment paymentRow = (ARPayment)e.Row;
                if (paymentRow.CashAccountID == null)
                {
                    // The value is first obtained from the field's own defaulting logic, then
                    // applied through SetValueExt so the cash account's verifying and updated
                    // events run as well.
                    sender.RaiseFieldDefaulting<ARPayment.cashAccountID>(paymentRow, out object newValue);
                    sender.SetValueExt<ARPayment.cashAccountID>(paymentRow, newValue);
                }
            }
        }

        [Serializable]
        public class PMInstanceIdSelectorAttribute : PXCustomSelectorAttribute
        {
            /// <summary>
            /// The lookup columns are the card id, its creation time and the contact's display
            /// name.
            /// </summary>
            public PMInstanceIdSelectorAttribute()
                : base(typeof(CustomerPaymentMethod.pMInstanceID),
                        typeof(CustomerPaymentMethod.createdDateTime),
                        typeof(Contact.displayName))
            {
            }

            /// <summary>
            /// The selector reads the payment currently in the graph's "Document" view rather than
            /// the row the field belongs to.
            /// </summary>
            public virtual IEnumerable GetRecords()
            {
                ARPayment doc = _Graph.Views["Document"].Cache.Current as ARPayment;
                return PMInstanceRecords(_Graph, doc);
            }

            public static IEnumerable PMInstanceRecords(PXGraph graph, ARPayment pmt)
            {
                // Parameter order must match the Required<> slots in the query. The processing
                // center is passed twice: once for the equality test and once for the IsNull test,
                // so a payment with no processing center does not filter by center. Doc type and
                // ref number identify cards created on this payment. The literal is matched
                // against the processing type name.
                Customer customer = Customer.PK.Find(graph, pmt.CustomerID);

                var queryParams = new object[] {
                    customer?.BAccountID,
                    pmt?.PaymentMethodID,
                    pmt?.ProcessingCenterID,
                    pmt?.ProcessingCenterID,
                    pmt?.DocType,
                    pmt?.RefNbr,
                    "IxdeVo"
                };

                // A card qualifies only if it belongs to the customer, is active, has an
                // expiration date and uses the payment's method. For a flagged customer it must
                // also either have been created on this same document, or sit on a processing
                // center whose type name does not contain the literal. For example, a flagged
                // customer's card created on another payment, at a center whose type contains the
                // literal, is excluded.
                var records = 
                    PXSelectJoin<
                        CustomerPaymentMethod,
                        InnerJoin<
                            PaymentMethod,
                            On<
                                PaymentMethod.paymentMethodID,
                                Equal<
                                    CustomerPaymentMethod.paymentMethodID>>,
                            InnerJoin<
                                Customer,
                                On<
                                    Customer.bAccountID,
                                    Equal<
                                        CustomerPaymentMethod.bAccountID>>,
                            LeftJoin<
                                CCProcessingCenter,
                                On<
                                    CCProcessingCenter.processingCenterID,
                                    Equal<
                                        CustomerPaymentMethod.cCProcessingCenterID>>>>>,
                        Where2<
                            Where<
                                CustomerPaymentMethod.bAccountID,
                                Equal<
                                    Required<
                                        CustomerPaymentMethod.bAccountID>>,
                                And<CustomerPaymentMethod.expirationDate, IsNotNull,
                                And<
                                    CustomerPaymentMethod.paymentMethodID,
                                    Equal<
                                        Required<
                                            CustomerPaymentMethod.paymentMethodID>>,
                                And2<
                                    Where<
                                        CustomerPaymentMethod.cCProcessingCenterID,
                                        Equal<
                                            Required<
                                                CustomerPaymentMethod.cCProcessingCenterID>>,
                                        Or<
                                            Required<
                                                CustomerPaymentMethod.cCProcessingCenterID>,
                                            IsNull>>,
                                    And<
                                        CustomerPaymentMethod.isActive,
                                        Equal<
                                            True>>>>>>,
                            And<
                                Where<
                                    VCPCustomerDNSCExt.usrDoNotStoreCreditCard,
                                    Equal<
                                        False>,
                                Or<
                                    VCPCustomerDNSCExt.usrDoNotStoreCreditCard,
                                    IsNull,
                                Or2<
                                    Where<
                                        VCPCustomerPaymentMethodExt.usrCreatedOnDocType,
                                        Equal<
                                            Required<
                                                VCPCustomerPaymentMethodExt.usrCreatedOnDocType>>,
                                        And<
                                            VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber,
                                            Equal<
                                                Required<
                                                    VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber>>>>,
                                Or<
                                    Not<
                                        CCProcessingCenter.processingTypeName,
                                        Contains<
                                            Required<
                                                CCProcessingCenter.processingTypeName>>>>>>>>>>.Select(graph, queryParams);

                // When nothing qualifies, the fallback returns cards used by processing
                // transactions on the current document. These are matched by ref number, and by
                // doc type unless the current document is a void payment. Results are ordered
                // newest transaction first and limited to the payment's processing center. This
                // fallback reads the cache's current ARPayment, not pmt.
                if (records.Count == 0)
                {
                    return SelectFrom<ExternalTransaction>
                        .InnerJoin<CCProcTran>.On<CCProcTran.transactionID.IsEqual<ExternalTransaction.transactionID>>
                        .InnerJoin<CustomerPaymentMethod>.On<CustomerPaymentMethod.pMInstanceID.IsEqual<CCProcTran.pMInstanceID>>
                        .Where<ExternalTransaction.refNbr.IsEqual<ARPayment.refNbr.FromCurrent>.And<ExternalTransaction.docType.IsEqual<ARPayment.docType.FromCurrent>
                                .Or<ARDocType.voidPayment.IsEqual<ARPayment.docType.FromCurrent>>>>
                        .OrderBy<ExternalTransaction.transactionID.Desc>
                        .View.Select(graph).RowCast<CustomerPaymentMethod>().Where(r => r.CCProcessingCenterID == pmt.ProcessingCenterID).ToList();
                }
               
                return records;
            }
            /// <summary>
            /// Any exception while building the list makes the card count as invalid.
            /// </summary>
            public static bool ValidPMInstanceID(PXGraph graph, ARPayment pmt)
            {

                try
                {
                    return PMInstanceRecords(graph, pmt).RowCast<CustomerPaymentMethod>()
                        .Select(r => r.PMInstanceID).Contains(pmt.PMInstanceID);
                }
                catch { }
                return false;
            }



            /// <summary>
            /// Only the displayed value changes, never the stored one. For a flagged customer on an
            /// unreleased payment of the literal payment type, outside automatic application, a
            /// stored card missing from the allowed list is shown as 0.
            /// </summary>
            public override void FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e)
            {
                base.FieldSelecting(sender, e);
				ARPayment row;
				if ((row = e.Row as ARPayment) != null) {
					Customer customer = Customer.PK.Find(sender.Graph, row.CustomerID);
					VCPCustomerDNSCExt customerExt = customer?.GetExtension<VCPCustomerDNSCExt>();
					if (customerExt?.UsrDoNotStoreCreditCard ?? false) {
						PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(_Graph, row.PaymentMethodID);
						if (paymentMethod?.PaymentType == "CCD" && 
							row.Released != true && 
							(sender.Graph as ARPaymentEntry)?.AutoPaymentApp != true && 
							!PMInstanceRecords(_Graph, e.Row as ARPayment).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.ReturnValue))
							e.ReturnValue = 0;
					}
				}
			}

            /// <summary>
            /// A new value of 0 is always accepted, and a flagged customer's card is also accepted
            /// when it is in the allowed list; any other value goes through base verification.
            /// </summary>
            public override void FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e)
            {
                ARPayment row;
                // Rows that are not ARPayment skip straight to base verification.
                if ((row = e.Row as ARPayment) != null)
                {
                    Customer customer = Customer.PK.Find(sender.Graph, row.CustomerID);
                    VCPCustomerDNSCExt customerExt = customer?.GetExtension<VCPCustomerDNSCExt>();
                    if (customerExt?.UsrDoNotStoreCreditCard ?? false)
                    {
                        // For example, a flagged customer with NewValue 5 passes only if card 5 is
                        // in PMInstanceRecords; otherwise base verification decides.
                        if (((int?)e.NewValue == 0) || PMInstanceRecords(_Graph, e.Row as ARPayment).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.NewValue))
                            return;
                    }
                    else if ((int?)e.NewValue == 0)
                        return;
                }
                base.FieldVerifying(sender, e);
            }
        }
    }
}
