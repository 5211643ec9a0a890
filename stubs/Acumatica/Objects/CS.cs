// Stand-in for the Acumatica host: feature switches, branches and companies screens (PX.Objects.CS).
using System;
using PX.Data;
using PX.Data.BQL;

namespace PX.Objects.CS
{
    // The single row of feature switches; customizations add their own switches as extension fields.
    public class FeaturesSet : IBqlTable
    {
        [PXDBString(64, IsKey = true)]
        [PXDefault(FeaturesMaint.LicenseKey)]
        public virtual string LicenseID { get; set; }
        public abstract class licenseID : BqlString.Field<licenseID> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IntegratedCardProcessing { get; set; }
        public abstract class integratedCardProcessing : BqlBool.Field<integratedCardProcessing> { }
    }

    // A feature switch column; the default and the parent switch matter to the screen only.
    public class FeatureAttribute : PXDBBoolAttribute
    {
        public FeatureAttribute(bool defaultValue) { }

        public FeatureAttribute(bool defaultValue, Type parent) { }

        public string DisplayName { get; set; }
        public bool Visible { get; set; } = true;
    }

    // Enable/Disable Features: a switch is turned on by saving the FeaturesSet row here.
    public class FeaturesMaint : PXGraph<FeaturesMaint, FeaturesSet>
    {
        internal const string LicenseKey = "DEFAULT";

        public PXSelect<FeaturesSet> Features;
    }

    public class BranchMaint : PXGraph<BranchMaint, BranchMaint.BranchBAccount>
    {
        public class BranchBAccount : PX.Objects.CR.BAccount { }

        public PXSelect<BranchBAccount> BAccount;
    }

    public class OrganizationMaint : PXGraph<OrganizationMaint, PX.Objects.CS.DAC.OrganizationBAccount>
    {
        public PXSelect<PX.Objects.CS.DAC.OrganizationBAccount> BAccount;
    }
}

namespace PX.Objects.CS.DAC
{
    public class OrganizationBAccount : PX.Objects.CR.BAccount { }
}

namespace Customization
{
    // Run when a customization project is published.
    public class CustomizationPlugin
    {
        public virtual void UpdateDatabase() { }

        public void WriteLog(string message) => PXTrace.WriteInformation(message);
    }
}
