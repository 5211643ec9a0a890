/*
 * Stores a card-present terminal record that is tied to a credit card processing center. Each
 * record holds an identity key, a display name, a merchant id, an Hsn, and standard audit and
 * concurrency columns. The processing center selector offers only centers that are active and
 * flagged for card present through the VCPCCProcessingCenterCP extension. A terminal can be found
 * by its identity with PK.Find, or by processing center plus Hsn with UK.Find. The FK class
 * declares the link to CCProcessingCenter so the framework can relate terminals to their center.
 */
using System;
using PX.Data;
using PX.Objects.CA;
using PX.Objects.GL;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.TM;
using DalreLia.DACExt.CardPresent;

namespace DalreLia.DAC.CardPresent
{
    [Serializable]
    [PXCacheName("VCPBoltTerminal")]
    public partial class VCPBoltTerminal : IBqlTable
    {
        #region TerminalId
        /// <summary>
        /// The database assigns this value on insert, and it is the only key field of the table.
        /// </summary>
        [PXDBIdentity(IsKey = true)]
        [PXUIField(DisplayName = "Terminal Id", IsReadOnly = true)]
        public virtual int? TerminalId { get; set; }
        public abstract class terminalId : PX.Data.BQL.BqlInt.Field<terminalId> { }
        #endregion
        #region ProcessingCenterID
        /// <summary>
        /// This is half of the key that UK.Find searches by, so an Hsn is looked up within the
        /// scope of one center.
        /// </summary>
        [PXDBString(10, IsUnicode = true)]
        [PXUIField(DisplayName = "Proc. Center ID")]
        [PXSelector(
            typeof(Search<CCProcessingCenter.processingCenterID,
                Where<CCProcessingCenter.isActive.IsEqual<True>
                    .And<VCPCCProcessingCenterCP.usrIxdeVoCardPresent.IsEqual<True>>>>))]

        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : PX.Data.BQL.BqlString.Field<processingCenterID> { }

        [PXDBString(50, IsUnicode = true, InputMask = "")]
        [PXUIField(DisplayName = "Name")]
        public virtual string Name { get; set; }
        public abstract class name : PX.Data.BQL.BqlString.Field<name> { }


        /// <summary>
        /// The field is read-only on screen, so users cannot type a merchant id into it.
        /// </summary>
        [PXDBString(36, IsUnicode = true, InputMask = "")]
        [PXUIField(DisplayName = "Merchant Id", IsReadOnly = true)]
        public virtual string MerchantId { get; set; }
        public abstract class merchantId : PX.Data.BQL.BqlString.Field<merchantId> { }


        /// <summary>
        /// The field is read-only on screen; combined with ProcessingCenterID, it identifies a
        /// terminal for UK.Find.
        /// </summary>
        [PXDBString(36, IsUnicode = true, InputMask = "")]
        [PXUIField(DisplayName = "Hsn", IsReadOnly = true)]
        public virtual string Hsn { get; set; }
        public abstract class hsn : PX.Data.BQL.BqlString.Field<hsn> { }


        #endregion
        #region Auditfields
        /// <summary>
        /// The framework updates this row version on each save and uses it to detect concurrent
        /// edits of the same terminal.
        /// </summary>
        [PXDBTimestamp()]
        [PXUIField(DisplayName = "Tstamp")]
        public virtual byte[] Tstamp { get; set; }
        public abstract class tstamp : PX.Data.BQL.BqlByteArray.Field<tstamp> { }

        #region CreatedByID
        /// <summary>
        /// The framework fills this and the following created and last-modified columns itself on
        /// insert and update, so code should not set them.
        /// </summary>
        [PXDBCreatedByID()]
        public virtual Guid? CreatedByID { get; set; }
        public abstract class createdByID : PX.Data.BQL.BqlGuid.Field<createdByID> { }

        #endregion
        #region CreatedByScreenID
        [PXDBCreatedByScreenID()]
        public virtual string CreatedByScreenID { get; set; }
        public abstract class createdByScreenID : PX.Data.BQL.BqlString.Field<createdByScreenID> { }

        #endregion
        #region CreatedDateTime
        [PXDBCreatedDateTime()]
        [PXUIField(DisplayName = "Created Date Time")]
        public virtual DateTime? CreatedDateTime { get; set; }
        public abstract class createdDateTime : PX.Data.BQL.BqlDateTime.Field<createdDateTime> { }
        #endregion
        #region LastModifiedByID
        [PXDBLastModifiedByID()]
        public virtual Guid? LastModifiedByID { get; set; }
        public abstract class lastModifiedByID : PX.Data.BQL.BqlGuid.Field<lastModifiedByID> { }

        #endregion
        #region LastModifiedByScreenID
        [PXDBLastModifiedByScreenID()]
        public virtual string LastModifiedByScreenID { get; set; }
        public abstract class lastModifiedByScreenID : PX.Data.BQL.BqlString.Field<lastModifiedByScreenID> { }

        #endregion
        #region LastModifiedDateTime
        [PXDBLastModifiedDateTime()]
        [PXUIField(DisplayName = "Last Modified Date Time")]
        public virtual DateTime? LastModifiedDateTime { get; set; }
        public abstract class lastModifiedDateTime : PX.Data.BQL.BqlDateTime.Field<lastModifiedDateTime> { }

        #endregion
        #region Noteid
        /// <summary>
        /// With defaulting turned off, no GUID is generated on insert, so Noteid stays null unless
        /// code assigns one.
        /// </summary>
        [PXDBGuid(false)]
        [PXUIField(DisplayName = "Noteid")]
        public virtual Guid? Noteid { get; set; }
        public abstract class noteid : PX.Data.BQL.BqlGuid.Field<noteid> { }
        #endregion
        #region PrimaryKey

        /// <summary>
        /// Resolves a terminal by its identity and returns null when no row matches.
        /// </summary>
        public class PK : PrimaryKeyOf<VCPBoltTerminal>.By<terminalId>
        {
            public static VCPBoltTerminal Find(PXGraph graph, int? terminalId) => FindBy(graph, terminalId);
        }
        /// <summary>
        /// Finds a terminal by processing center and Hsn, passed in that order, and returns null
        /// when nothing matches.
        /// </summary>
        public class UK : PrimaryKeyOf<VCPBoltTerminal>.By<processingCenterID,hsn>
        {
            public static VCPBoltTerminal Find(PXGraph graph, string processingCenter,string hsn) => FindBy(graph, processingCenter,hsn);
        }
        #endregion
        #region Foreign keys=

        public static class FK
        {
            /// <summary>
            /// Declares ProcessingCenterID as a single-field reference to CCProcessingCenter, so
            /// the framework's referential integrity checks can relate each terminal to its center.
            /// </summary>
            public class ProcessingCenterFK : 
                Field<processingCenterID>.IsRelatedTo<CCProcessingCenter.processingCenterID>.AsSimpleKey.WithTablesOf<CCProcessingCenter, VCPBoltTerminal>
            {
            } 

        }
        #endregion

        #endregion
    }
}
