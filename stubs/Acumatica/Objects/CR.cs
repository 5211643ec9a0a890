// Stand-in for the Acumatica host: business accounts, contacts and addresses (PX.Objects.CR).
using PX.Data;
using PX.Data.BQL;
using PX.Data.ReferentialIntegrity.Attributes;

namespace PX.Objects.CR
{
    // Customers, branches and companies are business accounts.
    public class BAccount : IBqlTable
    {
        public class PK : PrimaryKeyOf<BAccount>.By<bAccountID>
        {
            public static BAccount Find(PXGraph graph, int? bAccountID) => FindBy(graph, bAccountID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? BAccountID { get; set; }
        public abstract class bAccountID : BqlInt.Field<bAccountID> { }

        [PXDBString(30)]
        public virtual string AcctCD { get; set; }
        public abstract class acctCD : BqlString.Field<acctCD> { }

        [PXDBString(255)]
        public virtual string AcctName { get; set; }
        public abstract class acctName : BqlString.Field<acctName> { }

        [PXDBInt]
        public virtual int? DefContactID { get; set; }
        public abstract class defContactID : BqlInt.Field<defContactID> { }
    }

    // A second alias of BAccount for queries that need the table twice.
    public class BAccount2 : BAccount
    {
        public new class PK : PrimaryKeyOf<BAccount2>.By<bAccountID>
        {
            public static BAccount2 Find(PXGraph graph, int? bAccountID) => FindBy(graph, bAccountID);
        }

        public new abstract class bAccountID : BqlInt.Field<bAccountID> { }
    }

    public class Contact : IBqlTable
    {
        public class PK : PrimaryKeyOf<Contact>.By<contactID>
        {
            public static Contact Find(PXGraph graph, int? contactID) => FindBy(graph, contactID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? ContactID { get; set; }
        public abstract class contactID : BqlInt.Field<contactID> { }

        [PXDBString(255)]
        public virtual string DisplayName { get; set; }
        public abstract class displayName : BqlString.Field<displayName> { }

        [PXDBString(255)]
        public virtual string EMail { get; set; }
        public abstract class eMail : BqlString.Field<eMail> { }
    }

    public class Address : IBqlTable
    {
        public class PK : PrimaryKeyOf<Address>.By<addressID>
        {
            public static Address Find(PXGraph graph, int? addressID) => FindBy(graph, addressID);
        }

        [PXDBIdentity(IsKey = true)]
        public virtual int? AddressID { get; set; }
        public abstract class addressID : BqlInt.Field<addressID> { }

        [PXDBString(50)]
        public virtual string AddressLine1 { get; set; }
        public abstract class addressLine1 : BqlString.Field<addressLine1> { }

        [PXDBString(50)]
        public virtual string City { get; set; }
        public abstract class city : BqlString.Field<city> { }

        [PXDBString(50)]
        public virtual string State { get; set; }
        public abstract class state : BqlString.Field<state> { }

        [PXDBString(20)]
        public virtual string PostalCode { get; set; }
        public abstract class postalCode : BqlString.Field<postalCode> { }

        [PXDBString(2)]
        public virtual string CountryID { get; set; }
        public abstract class countryID : BqlString.Field<countryID> { }
    }
}
