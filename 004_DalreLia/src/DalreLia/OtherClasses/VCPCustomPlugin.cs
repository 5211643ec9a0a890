/*
 * Holds a string fallback helper and a customization plugin. The plugin's database step sets five
 * feature flags in the features table to false wherever they are null, and it leaves flags that
 * are already true or false unchanged.
 */
using PX.Common;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CS;
using PX.Objects.GL;
using System.Web.Compilation;
using PX.Api;
using Customization;
using PX.Objects.CA;

namespace DalreLia.OtherClasses
{
    public static class StringCoalesceExtension
    {
        /// <summary>
        /// Treats null, empty and whitespace-only strings as missing, so "  ".Coalesce("credit")
        /// returns "credit".
        /// </summary>
        public static string Coalesce(this string value, string fallback)
        {
            return string.IsNullOrWhiteSpace(value) ? fallback : value;
        }
    }

    public class VCPCustomPlugin : CustomizationPlugin
    {
        public override void UpdateDatabase()
        {
            WriteLog("UpdateDatabase Event (VA0001) - set default features if needed");
            
            // The graph only supplies the data context for the updates below; no record is loaded.
            var graph = PXGraph.CreateInstance<FeaturesMaint>();

            // Each update touches only rows where the flag is null, so running this step again
            // changes nothing.
            PXUpdate<
                Set<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures, False>, FeaturesSet,
                Where<
                    DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures,
                        IsNull>>.
            Update(graph);

            PXUpdate<
                Set<DACExt.VCPFeatureSetExtensions.usrIxdeVoSavedCardDesc, False>, FeaturesSet,
                Where<
                    DACExt.VCPFeatureSetExtensions.usrIxdeVoSavedCardDesc,
                        IsNull>>.
                Update(graph);

            PXUpdate<
                Set<DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard, False>, FeaturesSet,
                Where<
                    DACExt.VCPFeatureSetExtensions.usrIxdeVoDoNotStoreCard,
                        IsNull>>.
                Update(graph);

            PXUpdate<
                Set<DACExt.VCPFeatureSetExtensions.usrIxdeVoCP, False>, FeaturesSet,
                Where<
                    DACExt.VCPFeatureSetExtensions.usrIxdeVoCP,
                        IsNull>>.
                Update(graph);

            PXUpdate<
                Set<DACExt.VCPFeatureSetExtensions.usrIxdeVoSigCap, False>, FeaturesSet,
                Where<
                    DACExt.VCPFeatureSetExtensions.usrIxdeVoSigCap,
                        IsNull>>.
                Update(graph);
        }
    }
}
