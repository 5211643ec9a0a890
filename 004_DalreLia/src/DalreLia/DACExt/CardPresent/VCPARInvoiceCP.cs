/*
 * Adds a hidden terminal field to AR invoices, enabled only while the card-present license feature
 * is active.
 */
using PX.Data;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.Attributes.CardPresent;

namespace DalreLia.DACExt.CardPresent
{
    public sealed class VCPARInvoiceCP : PXCacheExtension<ARInvoice>
    {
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
        /// BqlTable ARRegister puts the value in the ARRegister column that the payment and
        /// register extensions also map; the terminal list is keyed on the invoice's VCPARInvoice
        /// processing center and allows one choice.
        /// </summary>
        [PXDBString(50, BqlTable = typeof(ARRegister))]
        [PXUIField(DisplayName = "Selected Terminal", Visible = false)]
        [VCPBoltTerminalList(
            typeof(VCPARInvoice.usrCCProcessingCenterID),
            MultiSelect = false)]
        public string UsrSelectedTerminal { get; set; }
        public abstract class usrSelectedTerminal : PX.Data.BQL.BqlString.Field<usrSelectedTerminal> { }
        #endregion
    }
}
