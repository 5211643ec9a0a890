/*
 * Adds fields and key helpers to stock receivables, setup, business-account and processing-center
 * records, and a licensing feature check switches each extension on. Register and invoice share
 * one stored processing-center column. A business account holds a default center plus a cash
 * account filtered by that center. Processing-center helpers read settings rows and resolve a
 * center from a merchant ID. Each IsActive turns an exception from the licensing check into false,
 * so the extension is hidden rather than failing.
 */
using System;
using System.Linq;
using PX.Data;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR;
using PX.Objects.CA;

namespace DalreLia.DACExt.IxdeVoFeatures
{
	public sealed class VCPARRegister : PXCacheExtension<PX.Objects.AR.ARRegister>
	{
		/// <summary>
		/// The framework calls this to decide whether the extension's fields exist, and a thrown
		/// licensing check is treated as inactive.
		/// </summary>
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			}
			catch
			{
				return false;
			}
		}
		#region UsrCCProcessingCenterID
		/// <summary>
		/// The selector lists active centers that are linked to the current payment's payment
		/// method. ValidateValue = false keeps a value that is not in that list, for example a
		/// center that was later set inactive.
		/// </summary>
		[PXDBString(10)]
		[PXSelector(typeof(Search2<CCProcessingCenter.processingCenterID,
			InnerJoin<CCProcessingCenterPmntMethod,
				On<CCProcessingCenter.processingCenterID, Equal<CCProcessingCenterPmntMethod.processingCenterID>>>,
			Where<CCProcessingCenter.isActive, Equal<True>, And<CCProcessingCenterPmntMethod.paymentMethodID, Equal<Current<ARPayment.paymentMethodID>>>>>), ValidateValue = false)]
		[PXUIField(DisplayName = "Proc. Center ID", Visible = false)]
		public String UsrCCProcessingCenterID { get; set; }
		public abstract class usrCCProcessingCenterID : PX.Data.BQL.BqlString.Field<usrCCProcessingCenterID> { }
		#endregion
		#region UsrForceVoid
		/// <summary>
		/// There is no default, so the flag reads null on a new row until something sets it.
		/// </summary>
		[PXDBBool]
		[PXUIField(DisplayName = "Force Void Flag", Visible = false)]
		public Boolean? UsrForceVoid { get; set; }
		public abstract class usrForceVoid : PX.Data.BQL.BqlBool.Field<usrForceVoid> { }
		#endregion
	}

	public sealed class VCPARInvoice : PXCacheExtension<PX.Objects.AR.ARInvoice>
	{
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			}
			catch
			{
				return false;
			}
		}
		#region UsrCCProcessingCenterID
		/// <summary>
		/// BqlField maps this field onto the register extension's column, so the invoice and
		/// VCPARRegister read and write one stored value. The only difference is that this selector
		/// filters by the invoice's payment method.
		/// </summary>
		[PXDBString(10, BqlField = typeof(VCPARRegister.usrCCProcessingCenterID))]
		[PXSelector(typeof(Search2<CCProcessingCenter.processingCenterID,
			InnerJoin<CCProcessingCenterPmntMethod,
				On<CCProcessingCenter.processingCenterID, Equal<CCProcessingCenterPmntMethod.processingCenterID>>>,
			Where<CCProcessingCenter.isActive, Equal<True>, And<CCProcessingCenterPmntMethod.paymentMethodID, Equal<Current<ARInvoice.paymentMethodID>>>>>), ValidateValue = false)]
		[PXUIField(DisplayName = "Proc. Center ID", Visible = false)]
		public String UsrCCProcessingCenterID { get; set; }
		public abstract class usrCCProcessingCenterID : PX.Data.BQL.BqlString.Field<usrCCProcessingCenterID> { }
		#endregion
	}

	public sealed class VCPARSetupExt : PXCacheExtension<PX.Objects.AR.ARSetup>
	{
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			}
			catch
			{
				return false;
			}
		}
		#region UsrDoNotSaveCard
		/// <summary>
		/// Both setup flags default to false, and PersistingCheck.Nothing lets a null value save
		/// without a required-field error.
		/// </summary>
		[PXDBBool]
		[PXUIField(DisplayName = "Do Not Store Card")]
		[PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
		public Boolean? UsrDoNotSaveCard { get; set; }
		public abstract class usrDoNotSaveCard : PX.Data.BQL.BqlBool.Field<usrDoNotSaveCard> { }
		#endregion
		#region UsrZeroDeclinePayment
		[PXDBBool]
		[PXUIField(DisplayName = "Zero Decline Payment")]
		[PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
		public Boolean? UsrZeroDeclinePayment { get; set; }
		public abstract class usrZeroDeclinePayment : PX.Data.BQL.BqlBool.Field<usrZeroDeclinePayment> { }
		#endregion
	}

	public sealed class VCPBAccountExt : PXCacheExtension<PX.Objects.CR.BAccount>
	{
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			}
			catch
			{
				return false;
			}
		}
		#region UsrProcessingCenter
		/// <summary>
		/// Only active centers can be picked, and this value also drives the cash-account list
		/// below.
		/// </summary>
		[PXDBString(10)]
		[PXUIField(DisplayName = "Default Processing Center")]
		[PXSelector(typeof(Search<CCProcessingCenter.processingCenterID, Where<CCProcessingCenter.isActive, Equal<True>>>))]
		public String UsrProcessingCenter { get; set; }
		public abstract class usrProcessingCenter : PX.Data.BQL.BqlString.Field<usrProcessingCenter> { }
		#endregion
		#region UsrDoNotStoreCard
		/// <summary>
		/// The field is unbound and has only a getter, so every read asks the licensing check for
		/// the do-not-store-card feature. The value follows that switch rather than the record, and
		/// a check that throws reads as false.
		/// </summary>
		[PXBool]
		[PXUIField(DisplayName = "DoNotStoreCard", Visible = false)]
		public bool? UsrDoNotStoreCard
		{
			get
			{
				try
				{
					return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard>();
				}
				catch
				{
					return false;
				}
			}
		}
		public abstract class usrDoNotStoreCard : PX.Data.BQL.BqlBool.Field<usrDoNotStoreCard> { }
		#endregion
		#region UsrCCCashAccountID
		/// <summary>
		/// Lists cash accounts tied to any payment method of the chosen default center and visible
		/// to the current user; grouping by cash account removes the duplicates that appear when
		/// several methods share one cash account.
		/// </summary>
		[PX.Objects.GL.CashAccount(
			typeof(Search5<
					CashAccount.cashAccountID,
					InnerJoin<PaymentMethodAccount,
						On<PaymentMethodAccount.cashAccountID, Equal<CashAccount.cashAccountID>>,
					InnerJoin<CCProcessingCenterPmntMethod,
						On<CCProcessingCenterPmntMethod.paymentMethodID, Equal<PaymentMethodAccount.paymentMethodID>>>>,
					Where<CCProcessingCenterPmntMethod.processingCenterID, Equal<Current<VCPBAccountExt.usrProcessingCenter>>,
						And<Match<Current<AccessInfo.userName>>>>,
					Aggregate<GroupBy<CashAccount.cashAccountID>>>),
			BqlTable = typeof(PX.Objects.CR.BAccount),
			BqlField = typeof(VCPBAccountExt.usrCCCashAccountID),
			Visibility = PXUIVisibility.Visible)]
		[PXUIField(DisplayName = "Default CC Cash Account", Visible = true)]
		public int? UsrCCCashAccountID { get; set; }
		/// <summary>
		/// The selector reads Current usrProcessingCenter, so the cash accounts offered change
		/// whenever the default center changes.
		/// </summary>
		public abstract class usrCCCashAccountID : PX.Data.BQL.BqlInt.Field<usrCCCashAccountID> { }
		#endregion
	}

	public sealed class VCPCCProcessingCenter : PXCacheExtension<PX.Objects.CA.CCProcessingCenter>
	{
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			}
			catch
			{
				return false;
			}
		}

		#region SettingsHelper
		/// <summary>
		/// Returns every detail row for the given center in one query, or an empty list when the
		/// center has none.
		/// </summary>
		public static System.Collections.Generic.List<PX.Objects.CA.CCProcessingCenterDetail> Settings(PXGraph graph, string ProcessingCenterID)
		{
			return new PXSelect<PX.Objects.CA.CCProcessingCenterDetail,
			Where<PX.Objects.CA.CCProcessingCenterDetail.processingCenterID, Equal<Required<CCProcessingCenterDetail.processingCenterID>>>>(graph).Select(ProcessingCenterID).RowCast<PX.Objects.CA.CCProcessingCenterDetail>().ToList();
		}

		/// <summary>
		/// Projects those rows, in the same order, into Value and DetailID pairs, the shape used by
		/// the V2 processing interfaces.
		/// </summary>
		public static System.Collections.Generic.List<PX.CCProcessingBase.Interfaces.V2.SettingsValue> SettingsValues(PXGraph graph, string ProcessingCenterID)
		{
			return (Settings(graph, ProcessingCenterID)).Select(s => new PX.CCProcessingBase.Interfaces.V2.SettingsValue { Value = s.Value, DetailID = s.DetailID }).ToList();
		}
		#endregion

		#region UsrReceiptMerchantName
		[PXDBString]
		[PXUIField(DisplayName = "Merchant Name")]
		public string UsrReceiptMerchantName { get; set; }
		public abstract class usrReceiptMerchantName : PX.Data.BQL.BqlString.Field<usrReceiptMerchantName> { }
		#endregion

		#region UsrReceiptMerchantAddress1
		[PXDBString]
		[PXUIField(DisplayName = "Merchant Address 1")]
		public string UsrReceiptMerchantAddress1 { get; set; }
		public abstract class usrReceiptMerchantAddress1 : PX.Data.BQL.BqlString.Field<usrReceiptMerchantAddress1> { }
		#endregion

		#region UsrReceiptMerchantAddress2
		[PXDBString]
		[PXUIField(DisplayName = "Merchant Address 2")]
		public string UsrReceiptMerchantAddress2 { get; set; }
		public abstract class usrReceiptMerchantAddress2 : PX.Data.BQL.BqlString.Field<usrReceiptMerchantAddress2> { }
		#endregion

		#region UsrReceiptMerchantAddress3
		[PXDBString]
		[PXUIField(DisplayName = "Merchant Address 3")]
		public string UsrReceiptMerchantAddress3 { get; set; }
		public abstract class usrReceiptMerchantAddress3 : PX.Data.BQL.BqlString.Field<usrReceiptMerchantAddress3> { }
		#endregion

		#region UsrReceiptMerchantCity
		[PXDBString]
		[PXUIField(DisplayName = "Merchant City")]
		public string UsrReceiptMerchantCity { get; set; }
		public abstract class usrReceiptMerchantCity : PX.Data.BQL.BqlString.Field<usrReceiptMerchantCity> { }
		#endregion

		#region UsrReceiptMerchantState
		[PXDBString]
		[PXUIField(DisplayName = "Merchant State")]
		public string UsrReceiptMerchantState { get; set; }
		public abstract class usrReceiptMerchantState : PX.Data.BQL.BqlString.Field<usrReceiptMerchantState> { }
		#endregion

		#region UsrReceiptMerchantPostal
		[PXDBString]
		[PXUIField(DisplayName = "Merchant Postal Code")]
		public string UsrReceiptMerchantPostal { get; set; }
		public abstract class usrReceiptMerchantPostal : PX.Data.BQL.BqlString.Field<usrReceiptMerchantPostal> { }
		#endregion
		/// <summary>
		/// This is a BQL string constant, so a field can be compared with the literal IxdeVo inside
		/// a query.
		/// </summary>
		public class IxdeVo : PX.Data.BQL.BqlString.Constant<IxdeVo>
		{
			public IxdeVo() : base("IxdeVo") { }
		}
		#region Keys
		public class PK : PrimaryKeyOf<PX.Objects.CA.CCProcessingCenter>.By<PX.Objects.CA.CCProcessingCenter.processingCenterID>
		{
			public static PX.Objects.CA.CCProcessingCenter Find(PXGraph graph, string processingCenterID) => FindBy(graph, processingCenterID);
		}
		public class UK : PrimaryKeyOf<PX.Objects.CA.CCProcessingCenter>.By<PX.Objects.CA.CCProcessingCenterDetail.value>
		{
			/// <summary>
			/// Finds the detail whose DetailID is MERCHANTID and whose stored Value equals the
			/// merchant ID's UTF-16 bytes encoded as Base64, then loads that detail's center by
			/// primary key. Values are compared in encoded form, and if several centers share the
			/// merchant ID the first row returned wins.
			/// </summary>
			public static PX.Objects.CA.CCProcessingCenter Find(PXGraph graph, string MerchantID)
			{
				var localCCProcessingCenterDetail = (PX.Objects.CA.CCProcessingCenterDetail)PXSelect<PX.Objects.CA.CCProcessingCenterDetail, Where<PX.Objects.CA.CCProcessingCenterDetail.detailID, Equal<Required<PX.Objects.CA.CCProcessingCenterDetail.detailID>>, And<PX.Objects.CA.CCProcessingCenterDetail.value, Equal<Required<PX.Objects.CA.CCProcessingCenterDetail.value>>>>>.Select(graph, "MERCHANTID", Convert.ToBase64String(System.Text.UnicodeEncoding.Unicode.GetBytes(MerchantID)));
				// If no detail matches, the select returns null and so does the lookup.
				return VCPCCProcessingCenter.PK.Find(graph, localCCProcessingCenterDetail?.ProcessingCenterID);
			}
		}
		#endregion
	}
	/// <summary>
	/// Key helpers for the link rows between processing centers and payment methods.
	/// </summary>
	public sealed class VCPCCProcessingCenterPmntMethod : PXCacheExtension<PX.Objects.CA.CCProcessingCenterPmntMethod>
	{
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoFeatures>();
			}
			catch
			{
				return false;
			}
		}
		#region Keys
		public class PK : PrimaryKeyOf<CCProcessingCenterPmntMethod>.By<CCProcessingCenterPmntMethod.processingCenterID, CCProcessingCenterPmntMethod.paymentMethodID>
		{
			public static CCProcessingCenterPmntMethod Find(PXGraph graph, string processingCenterID, string paymentMethodID) => FindBy(graph, processingCenterID, paymentMethodID);
		}
		/// <summary>
		/// Finds a link row for a payment method whose IsDefault matches the given flag. Passing
		/// true picks that payment method's default center link.
		/// </summary>
		public class Default : PrimaryKeyOf<CCProcessingCenterPmntMethod>.By<CCProcessingCenterPmntMethod.paymentMethodID, CCProcessingCenterPmntMethod.isDefault>
		{
			public static PX.Objects.CA.CCProcessingCenterPmntMethod Find(PXGraph graph, string paymentMethodID, bool isDefault) => FindBy(graph, paymentMethodID, isDefault);
		}
		#endregion
		#region ForeignKeys
		/// <summary>
		/// Declares the link's payment method as a reference to PaymentMethod for
		/// referential-integrity checks.
		/// </summary>
		public class PaymentMethodFK : PrimaryKeyOf<PaymentMethod>.By<PaymentMethod.paymentMethodID>.ForeignKeyOf<PX.Objects.CA.CCProcessingCenterPmntMethod>.By<PX.Objects.CA.CCProcessingCenterPmntMethod.paymentMethodID> { }
		#endregion



	}
	public sealed class VCPCCProcTran : PXCacheExtension<PX.Objects.AR.CCProcTran>
	{
		/// <summary>
		/// Unlike the other extensions here, this one is gated by the card-present feature rather
		/// than the general feature.
		/// </summary>
		public static bool IsActive()
		{
			try
			{
				return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoCP>();
			}
			catch
			{
				return false;
			}
		}
		#region Keys
		public class PK : PrimaryKeyOf<PX.Objects.AR.CCProcTran>.By<PX.Objects.AR.CCProcTran.transactionID>
		{
			public static PX.Objects.AR.CCProcTran Find(PXGraph graph, int? transactionID) => FindBy(graph, transactionID);
		}
		/// <summary>
		/// Looks up a transaction by the processor's string transaction number (PCTranNumber)
		/// rather than by the internal integer ID.
		/// </summary>
		public class UK : PrimaryKeyOf<PX.Objects.AR.CCProcTran>.By<PX.Objects.AR.CCProcTran.pCTranNumber>
		{
			public static PX.Objects.AR.CCProcTran Find(PXGraph graph, string transactionID) => FindBy(graph, transactionID);
		}
		#endregion
	}
}
