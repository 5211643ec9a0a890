/*
 * Exposes the shared terminal column directly on ARRegister when the card-present license feature
 * is active.
 */
using PX.Data;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR;
using DalreLia.Attributes.CardPresent;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPARRegisterCP : PXCacheExtension<ARRegister>
    {
        /// <summary>
        /// A license check that throws counts as inactive.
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

        #region UsrSelectedTerminal
        /// <summary>
        /// This is the same 50-character ARRegister column as in the invoice and payment
        /// extensions; the terminal list reads ARPayment.processingCenterID even though the cache
        /// is ARRegister.
        /// </summary>
        [PXDBString(50, BqlTable = typeof(ARRegister))]
        [PXUIField(DisplayName = "Selected Terminal", Visible = false)]
        [VCPBoltTerminalList(
            typeof(ARPayment.processingCenterID),
            MultiSelect = false)]
        public string UsrSelectedTerminal { get; set; }
        public abstract class usrSelectedTerminal : PX.Data.BQL.BqlString.Field<usrSelectedTerminal> { }
        #endregion
    }
}
