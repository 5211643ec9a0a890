/*
 * Adds the feature switches that the other extensions check through licensing. There is a parent
 * switch that is off by default, three switches that name it as their parent, and a hidden
 * signature-capture switch under card present. IsActive returns true, so these switches always
 * exist on the features record.
 */
using PX.Data;
using DalreLia.DACExt.IxdeVoFeatures;

namespace DalreLia.DACExt
{
	public sealed class VCPFeatureSetExtensions : PXCacheExtension<PX.Objects.CS.FeaturesSet>
	{
		public static bool IsActive()
		{
			return true;
		}
		#region UsrIxdeVoFeatures
		[PXDefault(PersistingCheck = PXPersistingCheck.Nothing)]
		[PX.Objects.CS.Feature(false, DisplayName = "Fenrerix Advanced Features", Visible = true)]
		public bool? UsrIxdeVoFeatures { get; set; }
		public abstract class usrIxdeVoFeatures : PX.Data.BQL.BqlBool.Field<usrIxdeVoFeatures> { }
		#endregion
		#region UsrIxdeVoSavedCardDesc
		/// <summary>
		/// This switch defaults to on and names the general feature as its parent, as the
		/// do-not-store-card switch below also does.
		/// </summary>
		[PXDefault(true, PersistingCheck = PXPersistingCheck.Nothing)]
		[PX.Objects.CS.Feature(true, typeof(VCPFeatureSetExtensions.usrIxdeVoFeatures), DisplayName = "Card Brand Name Descriptions during New Card in AR Payment (Needs to be off for BIG Commerce Setups)", Visible = true)]
		public bool? UsrIxdeVoSavedCardDesc { get; set; }
		public abstract class usrIxdeVoSavedCardDesc : PX.Data.BQL.BqlBool.Field<usrIxdeVoSavedCardDesc> { }

		#endregion
		#region UsrIxdeVoDoNotStoreCard
		[PXDefault(true, PersistingCheck = PXPersistingCheck.Nothing)]
		[PX.Objects.CS.Feature(true, typeof(VCPFeatureSetExtensions.usrIxdeVoFeatures), DisplayName = "Do Not Store Card (Retail Feature)", Visible = true)]
		public bool? UsrIxdeVoDoNotStoreCard { get; set; }
		public abstract class usrIxdeVoDoNotStoreCard : PX.Data.BQL.BqlBool.Field<usrIxdeVoDoNotStoreCard> { }

		#endregion
		#region UsrIxdeVoCP
		/// <summary>
		/// Card present defaults to off, and both the processing-transaction extension and
		/// signature capture depend on it.
		/// </summary>
		[PXDefault(PersistingCheck = PXPersistingCheck.Nothing)]
		[PX.Objects.CS.Feature(false, typeof(VCPFeatureSetExtensions.usrIxdeVoFeatures), DisplayName = "Card Present", Visible = true)]
		public bool? UsrIxdeVoCP { get; set; }
		public abstract class usrIxdeVoCP : PX.Data.BQL.BqlBool.Field<usrIxdeVoCP> { }
		#endregion
		#region UsrIxdeVoSigCap
		[PXDefault(PersistingCheck = PXPersistingCheck.Nothing)]
		[PX.Objects.CS.Feature(false, typeof(VCPFeatureSetExtensions.usrIxdeVoCP), DisplayName = "Signature Capture", Visible = false)]
		public bool? UsrIxdeVoSigCap { get; set; }
		public abstract class usrIxdeVoSigCap : PX.Data.BQL.BqlBool.Field<usrIxdeVoSigCap> { }
		#endregion
	}
}
