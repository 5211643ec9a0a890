/*
 * Limits which stored customer cards a cash sale may use when the customer is flagged "do not
 * store credit card". The card field gets a custom selector whose list comes from
 * PMInstanceRecords, and the same list drives display, validation and defaulting. If no card
 * matches the filter, the list falls back to cards seen on this document's external transactions.
 * For flagged customers, an unlisted card on an unreleased CCD document shows as 0, and 0 passes
 * validation. The default card is left empty for flagged customers, and all other customers keep
 * the base behaviour.
 */
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using System;
using System.Collections;
using System.Linq;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.DACExt.IxdeVoFeatures;
using ARCashSale = PX.Objects.AR.Standalone.ARCashSale;

namespace DalreLia.GraphExt.IxdeVoDoNotStoreCard
{
    public class VCPARCashSaleEntryDNSCExt : PXGraphExtension<ARCashSaleEntry>
	{
        public static bool IsActive()
		{
			try
			{
				// Any exception from the license check is treated as the feature being off, so the
				// extension stays inactive.
				return Licensing.LicenseActive<DalreLia.DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
			}
			catch
			{
				return false;
			}
		}

        #region Cache Attached
        #region ARCashSale
        #region Override PMInstanceID
        /// <summary>
        /// Merges a selector limited to the document customer's cards for the same payment method
        /// and processing center, keeping inactive cards only when they are the one already chosen.
        /// </summary>
        [PXMergeAttributes(Method = MergeMethod.Merge)]
        [PXSelector(typeof(Search<CustomerPaymentMethod.pMInstanceID, Where<CustomerPaymentMethod.bAccountID, Equal<Current<ARCashSale.customerID>>, And<CustomerPaymentMethod.paymentMethodID, Equal<Current<ARCashSale.paymentMethodID>>, And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Current<ARCashSale.processingCenterID>>, And<Where<CustomerPaymentMethod.isActive, Equal<True>, Or<CustomerPaymentMethod.pMInstanceID, Equal<Current<ARCashSale.pMInstanceID>>>>>>>>>)
			   , DescriptionField = typeof(CustomerPaymentMethod.descr))]
        protected void _(Events.CacheAttached<ARCashSale.pMInstanceID> e)
        { }

        /// <summary>
        /// Maps the field to the payment's PMInstanceID column and swaps in the custom selector
        /// below, which supplies its own record list.
        /// </summary>
        [PXDBInt(BqlField = typeof(ARPayment.pMInstanceID))]
        [PXUIField(DisplayName = "Card/Account No")]
        [PMInstanceIdSelector(DescriptionField = typeof(CustomerPaymentMethod.descr))]
        protected virtual void ARCashSale_PMInstanceID_CacheAttached(PXCache cache)
        { }

        [Serializable]
        public class PMInstanceIdSelectorAttribute : PXCustomSelectorAttribute
		{
			/// <summary>
			/// Keys the lookup on PMInstanceID and shows the card's creation time and contact
			/// display name as columns.
			/// </summary>
			public PMInstanceIdSelectorAttribute()
				: base(typeof(CustomerPaymentMethod.pMInstanceID), new Type[] { typeof(CustomerPaymentMethod.createdDateTime), typeof(PX.Objects.CR.Contact.displayName) })
			{
			}

			public virtual IEnumerable GetRecords()
			{
				// The list depends on the document held as Current in the "Document" view, so it
				// changes as the user switches records.
				ARCashSale pmt = _Graph.Views["Document"].Cache.Current as ARCashSale;

				return PMInstanceRecords(_Graph, pmt);
			}

			/// <summary>
			/// Builds the shared card list used by the selector, ValidPMInstanceID, FieldSelecting
			/// and FieldVerifying.
			/// </summary>
			public static IEnumerable PMInstanceRecords(PXGraph graph, ARCashSale pmt)
			{
				var customer = PX.Objects.AR.Customer.PK.Find(graph, pmt.CustomerID);

				// Cards must belong to the customer, match the payment method and be active. If
				// the document has a processing center, cards must also match it; if it has none,
				// any center is accepted. That is why ProcessingCenterID is passed twice. For a
				// "do not store card" customer, a card is listed only if it was created on this
				// document's type and number, or if its center's processing type name does not
				// contain "IxdeVo".
				PXResultset<CustomerPaymentMethod> records = PXSelectJoin<CustomerPaymentMethod,
					InnerJoin<PaymentMethod, On<PaymentMethod.paymentMethodID, Equal<CustomerPaymentMethod.paymentMethodID>>,
						InnerJoin<PX.Objects.AR.Customer, On<PX.Objects.AR.Customer.bAccountID, Equal<CustomerPaymentMethod.bAccountID>>,
							LeftJoin<CCProcessingCenter, On<CCProcessingCenter.processingCenterID, Equal<CustomerPaymentMethod.cCProcessingCenterID>>>>>,
							Where2<Where<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
								And<CustomerPaymentMethod.paymentMethodID, Equal<Required<CustomerPaymentMethod.paymentMethodID>>,
									And2<Where<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
										Or<Required<CustomerPaymentMethod.cCProcessingCenterID>, IsNull>>,
									And<CustomerPaymentMethod.isActive, Equal<True>>>>>,
							And<Where<
								VCPCustomerDNSCExt.usrDoNotStoreCreditCard, Equal<False>,
								Or<VCPCustomerDNSCExt.usrDoNotStoreCreditCard, IsNull,
								Or2<Where<VCPCustomerPaymentMethodExt.usrCreatedOnDocType, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocType>>,
									And<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber, Equal<Required<VCPCustomerPaymentMethodExt.usrCreatedOnDocNumber>>>>,
								Or<Not<CCProcessingCenter.processingTypeName, Contains<Required<CCProcessingCenter.processingTypeName>>>
								>>>>>>>
							.Select(graph, customer?.BAccountID, pmt?.PaymentMethodID, pmt?.ProcessingCenterID, pmt?.ProcessingCenterID, pmt?.DocType, pmt?.RefNbr, "IxdeVo");

				// With no matching stored card, falls back to cards referenced by this document's
				// external transactions, or by void-payment transactions with the same reference
				// number, newest first. This query reads the graph's Current cash sale rather than
				// the pmt argument.
				if (records.Count == 0)
				{
					var QueryResult = PXSelectJoin<ExternalTransaction,
							InnerJoin<CCProcTran, On<CCProcTran.transactionID, Equal<ExternalTransaction.transactionID>>,
							InnerJoin<CustomerPaymentMethod, On<CustomerPaymentMethod.pMInstanceID, Equal<CCProcTran.pMInstanceID>>>>,
						Where<ExternalTransaction.refNbr, Equal<Current<ARCashSale.refNbr>>,
							And<Where<ExternalTransaction.docType, Equal<Current<ARCashSale.docType>>, Or<ExternalTransaction.docType, Equal<ARDocType.voidPayment>>>>>, OrderBy<Desc<ExternalTransaction.transactionID>>>
					.Select(graph)
					.RowCast<CustomerPaymentMethod>()
					.Where(r => r.CCProcessingCenterID == pmt.ProcessingCenterID);

					// ToList turns the filtered query into a concrete list so callers can
					// enumerate it.
					return QueryResult.ToList();
				}
				else
					return records;
			}

			/// <summary>
			/// True only when the document's PMInstanceID is in the list; any exception while
			/// building the list yields false.
			/// </summary>
			public static bool ValidPMInstanceID(PXGraph graph, ARCashSale pmt)
			{
				try
				{
					return PMInstanceRecords(graph, pmt).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains(pmt.PMInstanceID);
				}
				catch
				{
					return false;
				}
			}

			#region Overrides
			#region FieldSelecting
			/// <summary>
			/// Runs the base formatting first, then may replace the displayed value.
			/// </summary>
			public override void FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e)
			{
				base.FieldSelecting(sender, e);

				var ARCashSaleRow = e.Row as ARCashSale;

				if (ARCashSaleRow != null)
				{
					var customer = PX.Objects.AR.Customer.PK.Find(sender.Graph, ARCashSaleRow.CustomerID);
					VCPCustomerDNSCExt customerExt = customer != null ? customer.GetExtension<VCPCustomerDNSCExt>() : null;

					if (customerExt?.UsrDoNotStoreCreditCard == true)
					{
						PX.Objects.CA.PaymentMethod PaymentMethod = VCPPaymentMethod.PK.Find(_Graph, ARCashSaleRow.PaymentMethodID);
						if (PaymentMethod?.PaymentType == "CCD")
						{
							// Released documents keep their value. For an unreleased one, a stored
							// card 42 missing from the list is displayed as 0.
							if (ARCashSaleRow.Released != true && !PMInstanceRecords(_Graph, ARCashSaleRow).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.ReturnValue))
								e.ReturnValue = 0;
						}
					}
				}
			}
			#endregion

			#region FieldVerifying
			/// <summary>
			/// A flagged customer may enter 0 or any listed card without base verification. For
			/// every customer, 0 also skips base verification, so it acts as the empty choice.
			/// Other values, and rows that are not cash sales, go through base verification.
			/// </summary>
			public override void FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e)
			{
				ARCashSale row = e.Row as ARCashSale;

				if (row != null)
				{
					var customer = PX.Objects.AR.Customer.PK.Find(sender.Graph, row.CustomerID);
					VCPCustomerDNSCExt customerExt = customer != null ? customer.GetExtension<VCPCustomerDNSCExt>() : null;

					if (customerExt?.UsrDoNotStoreCreditCard == true && 
						((int?)e.NewValue == 0 || PMInstanceRecords(_Graph, row).RowCast<CustomerPaymentMethod>().Select(r => r.PMInstanceID).Contains((int?)e.NewValue)))
						return;

					if ((int?)e.NewValue == 0)
						return;
				}
				base.FieldVerifying(sender, e);
			} 
			#endregion
			#endregion
		} 
        #endregion
        #endregion
        #endregion

        #region Event Hadlers
        /// <summary>
        /// For a flagged customer no card is defaulted, and the base defaulting handler is skipped.
        /// Other customers get the base default. When the row is not a cash sale, neither branch
        /// runs.
        /// </summary>
        protected void ARCashSale_PMInstanceID_FieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e, PXFieldDefaulting BaseObject)
        {
            var ARCashSaleRow = e.Row as ARCashSale;
			if (ARCashSaleRow != null)
            {
				var customer = PX.Objects.AR.Customer.PK.Find(Base, ARCashSaleRow.CustomerID);
				VCPCustomerDNSCExt customerExt = customer != null ? customer.GetExtension<VCPCustomerDNSCExt>() : null;

				if (customerExt?.UsrDoNotStoreCreditCard == true)
					e.NewValue = null;
				else
					BaseObject?.Invoke(sender, e);
			}
        }
		#endregion
    }
}
