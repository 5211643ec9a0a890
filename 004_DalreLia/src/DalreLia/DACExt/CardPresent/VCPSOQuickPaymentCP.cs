/*
 * Adds an unbound field to the quick payment record holding the chosen card terminal, whose
 * choices come from the terminal list attribute keyed on the payment's processing center.
 */
using System;

using PX.Data;
using PX.Objects.SO;
using DalreLia.Attributes.CardPresent;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPSOQuickPaymentCP : PXCacheExtension<SOQuickPayment>
    {
        public static bool IsActive()
        {
            try { return Licensing.LicenseActive<VCPFeatureSetExtensions.usrIxdeVoCP>(); }
            catch { return false; }
        }

        #region UsrSelectedTerminal
        /// <summary>
        /// Not stored, so the selection lives only in the cache; the attribute rebuilds the allowed
        /// HSN values on each RowSelected.
        /// </summary>
        [PXString(50)]
        [PXUIField(DisplayName = "Selected Terminal", Visible = false)]
        [VCPBoltTerminalList(typeof(SOQuickPayment.processingCenterID), MultiSelect = false)]
        public String UsrSelectedTerminal { get; set; }
        public abstract class usrSelectedTerminal : PX.Data.BQL.BqlString.Field<usrSelectedTerminal> { }
        #endregion
    }
}
