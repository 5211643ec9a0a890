/*
 * Stores a default card-present terminal for each pair of user and processing center, with the two
 * together as the key. The terminals offered for Hsn are filtered by the center already on the
 * row, and PK.Find fetches a row by both key values.
 */
using PX.Data;
using PX.Data.BQL;
using PX.Data.ReferentialIntegrity.Attributes;
using System;
using DalreLia.Attributes.CardPresent;
using DalreLia.DACExt.CardPresent;

namespace DalreLia.DAC.CardPresent
{
	[Serializable]
	[PXHidden]
	public class VCPDefaultBoltTerminal : IBqlTable
	{
		#region UserID
		[PXDBGuid(IsKey = true)]
		[PXUIField(DisplayName = "User ID")]
		public virtual Guid? UserID { get; set; }
		public abstract class userID : BqlType<IBqlGuid, Guid>.Field<userID> { }
		#endregion

		#region HSN
		/// <summary>
		/// The value is held in up to 36 characters, and the list of terminals offered depends on
		/// this row's processing center.
		/// </summary>
		[PXDBString(36, IsUnicode = true, InputMask = "")]
		[PXUIField(DisplayName = "Default Terminal")]
		[VCPBoltTerminalList(typeof(cCProcessingCenter))]
		public virtual String Hsn { get; set; }
		public abstract class hsn : BqlType<IBqlString, string>.Field<hsn> { }
		#endregion

		#region cCProcessingCenter
		/// <summary>
		/// This is the second half of the key, and only centers whose card-present flag is set in
		/// their extension can be picked.
		/// </summary>
		[PXDBString(10, IsUnicode = true, InputMask = "", IsKey = true)]
		[PXUIField(DisplayName = "CC Processing Center")]
		[PXSelector(typeof(Search<PX.Objects.CA.CCProcessingCenter.processingCenterID, Where<VCPCCProcessingCenterCP.usrIxdeVoCardPresent, Equal<True>>>))]
		public virtual String CCProcessingCenter { get; set; }
		public abstract class cCProcessingCenter : BqlType<IBqlString, string>.Field<cCProcessingCenter> { }
		#endregion
		#region Keys
		public class PK : PrimaryKeyOf<VCPDefaultBoltTerminal>.By<userID, cCProcessingCenter>
		{
			public static VCPDefaultBoltTerminal Find(PXGraph graph, Guid userID, String cCProcessingCenter) => FindBy(graph, userID, cCProcessingCenter);
		}

		#endregion
	}
}
