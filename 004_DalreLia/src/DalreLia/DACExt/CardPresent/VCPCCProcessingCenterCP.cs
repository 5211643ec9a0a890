/*
 * Extends processing centers with card-present settings: a stored on/off switch, an unbound
 * options flag, a sharing flag that can be edited only when card-present is on, and stored
 * terminal prompt options that have defaults. These fields apply only while the card-present
 * license feature is active. A processing-center key lets other code load the base record by its
 * ID.
 */
using PX.Data;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.CA;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPCCProcessingCenterCP : PXCacheExtension<CCProcessingCenter>
    {
        /// <summary>
        /// Returns false, rather than throwing, when the license check throws.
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

        #region UsrIxdeVoCardPresent
        /// <summary>
        /// There is no PXDefault, so on a new center this stays null until set; the sharing field
        /// below is enabled only when it is true.
        /// </summary>
        [PXDBBool]
        [PXUIField(DisplayName = "Card Present Support")]
        public bool? UsrIxdeVoCardPresent { get; set; }
        public abstract class usrIxdeVoCardPresent : PX.Data.BQL.BqlBool.Field<usrIxdeVoCardPresent> { }
        #endregion

        #region UsrIxdeVoCardPresentOptions
        /// <summary>
        /// PXBool without DB makes this an unbound value that is not saved with the center.
        /// </summary>
        [PXBool]
        [PXUIField(DisplayName = "Card Present Options", Visible = false)]
        public bool? UsrIxdeVoCardPresentOptions { get; set; }
        public abstract class usrIxdeVoCardPresentOptions : PX.Data.BQL.BqlBool.Field<usrIxdeVoCardPresentOptions> { }
        #endregion

        #region UsrTerminalSharing
        /// <summary>
        /// While card-present is off or null, PXUIEnabled disables the checkbox, but any stored
        /// value is kept.
        /// </summary>
        [PXDBBool]
        [PXUIField(DisplayName = "Allow Terminal Sharing")]
        [PXUIEnabled(typeof(usrIxdeVoCardPresent))]
        public bool? UsrTerminalSharing { get; set; }
        public abstract class usrTerminalSharing : PX.Data.BQL.BqlBool.Field<usrTerminalSharing> { }
        #endregion

        #region UsrIncludeSig
        /// <summary>
        /// PersistingCheck.Nothing on this default and the ones that follow lets a null value be
        /// saved without a required-field error.
        /// </summary>
        [PXDBBool]
        [PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Include Signature")]
        public bool? UsrIncludeSig { get; set; }
        public abstract class usrIncludeSig : PX.Data.BQL.BqlBool.Field<usrIncludeSig> { }
        #endregion

        #region UsrIncludeAmountDisplay
        [PXDBBool]
        [PXDefault(true, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Include Amount Display")]
        public bool? UsrIncludeAmountDisplay { get; set; }
        public abstract class usrIncludeAmountDisplay : PX.Data.BQL.BqlBool.Field<usrIncludeAmountDisplay> { }
        #endregion

        #region UsrConfirmAmount
        [PXDBBool]
        [PXDefault(true, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Confirm Amount")]
        public bool? UsrConfirmAmount { get; set; }
        public abstract class usrConfirmAmount : PX.Data.BQL.BqlBool.Field<usrConfirmAmount> { }
        #endregion

        #region UsrIncludeAVS
        [PXDBBool]
        [PXDefault(true, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Include AVS")]
        public bool? UsrIncludeAVS { get; set; }
        public abstract class usrIncludeAVS : PX.Data.BQL.BqlBool.Field<usrIncludeAVS> { }
        #endregion

        #region UsrBeep
        [PXDBBool]
        [PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Beep")]
        public bool? UsrBeep { get; set; }
        public abstract class usrBeep : PX.Data.BQL.BqlBool.Field<usrBeep> { }
        #endregion

        #region UsrAid
        /// <summary>
        /// The stored values are the lowercase codes credit and debit; the capitalized strings are
        /// only the labels shown. New rows start at credit.
        /// </summary>
        [PXDBString]
        [PXStringList(
            new string[] { "credit", "debit" },
            new string[] { "Credit", "Debit" })]
        [PXDefault("credit", PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Process Tran Type")]
        public string UsrAid { get; set; }
        public abstract class usrAid : PX.Data.BQL.BqlString.Field<usrAid> { }
        #endregion

        #region UsrIncludePIN
        [PXDBBool]
        [PXDefault(false, PersistingCheck = PXPersistingCheck.Nothing)]
        [PXUIField(DisplayName = "Include PIN")]
        public bool? UsrIncludePIN { get; set; }
        public abstract class usrIncludePIN : PX.Data.BQL.BqlBool.Field<usrIncludePIN> { }
        #endregion

        #region Keys
        /// <summary>
        /// Declared new to hide the base PK; Find delegates to FindBy with the processing center ID
        /// as the single key field.
        /// </summary>
        new public class PK : PrimaryKeyOf<CCProcessingCenter>.By<CCProcessingCenter.processingCenterID>
        {
            public new static CCProcessingCenter Find(PXGraph graph, string processingCenterID) => FindBy(graph, processingCenterID);
        }
        #endregion
    }
}
