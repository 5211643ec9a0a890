/*
 * Holds the plug-in's localizable message texts; TestCredentials throws TestCredsFailed when no
 * location comes back.
 */
using PX.Common;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    [PXLocalizable]
    public class Messages
    {
        public const string ProcessingPluginDisplayName = "Test CC Version 2";
        public const string SettingsEmpty = "Settings must be defined.";
        public const string AllowedValuesAre0and1 = "The allowed values are 0 and 1 only.";
        public const string UnknownDetailID = "Detail ID is unknown.";
        public const string AddPayment = "Add Payment";
        public const string EditPayment = "Edit Payment";
        public const string TestCredsFailed = "Testing of credentials failed. Check trace for more detials";
    }
}
