// Stand-in for the Acumatica host: branches, companies, the cash account attribute (PX.Objects.GL), warehouses (IN) and currency info (CM).
using System;
using PX.Data;
using PX.Data.BQL;
using PX.Data.ReferentialIntegrity.Attributes;

namespace PX.Objects.GL
{
    public class Branch : IBqlTable
    {
        public class PK : PrimaryKeyOf<Branch>.By<branchID>
        {
            public static Branch Find(PXGraph graph, int? branchID) => FindBy(graph, branchID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? BranchID { get; set; }
        public abstract class branchID : BqlInt.Field<branchID> { }

        [PXDBInt]
        public virtual int? BAccountID { get; set; }
        public abstract class bAccountID : BqlInt.Field<bAccountID> { }

        [PXDBInt]
        public virtual int? OrganizationID { get; set; }
        public abstract class organizationID : BqlInt.Field<organizationID> { }
    }

    // A cash account field; its choices are the rows of its search.
    public class CashAccountAttribute : PXDBIntAttribute
    {
        readonly Type search;

        public CashAccountAttribute(Type search) { this.search = search; }

        internal override Type Search => search;

        public PXUIVisibility Visibility { get; set; }
        public bool ValidateValue { get; set; } = true;
    }
}

namespace PX.Objects.GL.DAC
{
    public class Organization : IBqlTable
    {
        public class PK : PrimaryKeyOf<Organization>.By<organizationID>
        {
            public static Organization Find(PXGraph graph, int? organizationID) => FindBy(graph, organizationID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? OrganizationID { get; set; }
        public abstract class organizationID : BqlInt.Field<organizationID> { }

        [PXDBInt]
        public virtual int? BAccountID { get; set; }
        public abstract class bAccountID : BqlInt.Field<bAccountID> { }
    }
}

namespace PX.Objects.IN
{
    public class INSite : IBqlTable
    {
        public class PK : PrimaryKeyOf<INSite>.By<siteID>
        {
            public static INSite Find(PXGraph graph, int? siteID) => FindBy(graph, siteID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? SiteID { get; set; }
        public abstract class siteID : BqlInt.Field<siteID> { }
    }
}

namespace PX.Objects.CM.Extensions
{
    /// <summary>
    /// An empty DAC in this stub, unlike Acumatica's CurrencyInfo, which carries the currency, the
    /// rate and its effective date.
    /// </summary>
    public class CurrencyInfo : IBqlTable { }
}
