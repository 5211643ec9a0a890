/*
 * Adds the same hidden single-select terminal field to AR payments, stored in ARRegister and
 * active only under the card-present license feature.
 */
using PX.Data;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR;
using DalreLia.Attributes.CardPresent;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPARPaymentCP : PXCacheExtension<ARPayment>
    {
        /// <summary>
        /// Any exception from the license check is caught and reported as false, so the extension
        /// stays off.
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
        /// Unlike the invoice version, the terminal list here is keyed on
        /// ARPayment.processingCenterID.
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
