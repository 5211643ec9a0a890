using System;
using System.Linq;
using System.Threading;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using PX.Objects.CS;
using PX.Objects.CS.DAC;
using PX.Objects.GL;
using PX.Objects.GL.DAC;

namespace CSharpTests
{
    /// <summary>
    /// The set-up a company has before the screens of "Fenrerix Advanced Features" are used: payment methods and
    /// their processing centers and cash accounts, companies and branches with their default centers, customers
    /// and their stored cards. Keys are unique per call, since all tests share one store.
    /// </summary>
    static class Shop
    {
        static int next;

        public static string Key(string prefix) => prefix + Interlocked.Increment(ref next).ToString("0000");

        /// <summary>A card payment method ("CCD"), linked to the centers given (the flagged one is its default).</summary>
        public static string Method(bool ach = false, params (string Center, bool IsDefault)[] centers)
        {
            var g = PXGraph.CreateInstance<PaymentMethodMaint>();
            var pm = g.PaymentMethod.Insert(new PaymentMethod { PaymentMethodID = Key("M"), Descr = "Card", PaymentType = PaymentMethodType.CreditCard, IsAccountNumberRequired = true });
            pm.GetExtension<VCPPaymentMethod>().UsrVCPIsACH = ach;
            foreach (var (center, isDefault) in centers)
                g.Caches[typeof(CCProcessingCenterPmntMethod)].Insert(new CCProcessingCenterPmntMethod { ProcessingCenterID = center, PaymentMethodID = pm.PaymentMethodID, IsDefault = isDefault });
            g.Actions.PressSave();
            return pm.PaymentMethodID;
        }

        /// <summary>A cash account that the payment method uses, on a GL account of its own unless one is given.</summary>
        public static int CashAccount(string method, int? glAccount = null)
        {
            var g = PXGraph.CreateInstance<PaymentMethodMaint>();
            var account = (CashAccount)g.Caches[typeof(CashAccount)].Insert(new CashAccount { AccountID = glAccount ?? Interlocked.Increment(ref next) });
            g.Actions.PressSave();
            g.Caches[typeof(PaymentMethodAccount)].Insert(new PaymentMethodAccount { PaymentMethodID = method, CashAccountID = account.CashAccountID });
            g.Actions.PressSave();
            return account.CashAccountID.Value;
        }

        /// <summary>A company whose account has the default center given.</summary>
        public static int Company(string center = null)
        {
            var g = PXGraph.CreateInstance<OrganizationMaint>();
            var account = g.BAccount.Insert(new OrganizationBAccount { AcctCD = Key("O") });
            account.GetExtension<VCPBAccountExt>().UsrProcessingCenter = center;
            g.Actions.PressSave();
            var company = (Organization)g.Caches[typeof(Organization)].Insert(new Organization { BAccountID = account.BAccountID });
            g.Actions.PressSave();
            return company.OrganizationID.Value;
        }

        /// <summary>A branch of the company whose account has the default center and card cash account given.</summary>
        public static int Branch(int company, string center = null, int? cashAccount = null)
        {
            var g = PXGraph.CreateInstance<BranchMaint>();
            var account = g.BAccount.Insert(new BranchMaint.BranchBAccount { AcctCD = Key("B") });
            var ext = account.GetExtension<VCPBAccountExt>();
            ext.UsrProcessingCenter = center;
            ext.UsrCCCashAccountID = cashAccount;
            g.Actions.PressSave();
            var branch = (Branch)g.Caches[typeof(Branch)].Insert(new Branch { BAccountID = account.BAccountID, OrganizationID = company });
            g.Actions.PressSave();
            return branch.BranchID.Value;
        }

        public static int Customer(string customerClass = null)
        {
            var g = PXGraph.CreateInstance<CustomerMaint>();
            if (customerClass != null && CustomerClassOf(g, customerClass) == null)
                g.Caches[typeof(CustomerClass)].Insert(new CustomerClass { CustomerClassID = customerClass, SavePaymentProfiles = customerClass.Substring(0, 1) });
            var customer = g.CurrentCustomer.Insert(new Customer { AcctCD = Key("C"), AcctName = "Pat Sample", CustomerClassID = customerClass });
            g.Actions.PressSave();
            return customer.BAccountID.Value;
        }

        static CustomerClass CustomerClassOf(PXGraph g, string id)
            => PXSelect<CustomerClass, Where<CustomerClass.customerClassID, Equal<Required<CustomerClass.customerClassID>>>>.Select(g, id);

        /// <summary>A stored card of the customer (its CCPID the payment profile given); optionally the customer's default card.</summary>
        public static int Card(int customer, string method, string center, bool isDefault = false, bool active = true, bool expires = true,
            string profile = null, string token = null)
        {
            var g = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            var card = g.CustomerPaymentMethod.Insert(new CustomerPaymentMethod
            {
                BAccountID = customer, PaymentMethodID = method, CCProcessingCenterID = center, IsActive = active,
                ExpirationDate = expires ? new DateTime(2030, 12, 31) : (DateTime?)null, Descr = "VISA 1111",
            });
            foreach (CustomerPaymentMethodDetail d in g.Details.Cache.Cached.RowCast<CustomerPaymentMethodDetail>().Where(d => d.PMInstanceID == card.PMInstanceID))
                d.Value = d.DetailID == "CCPID" ? profile : token;
            g.Actions.PressSave();
            if (isDefault)
            {
                var m = PXGraph.CreateInstance<CustomerMaint>();
                Customer c = PXSelect<Customer, Where<Customer.bAccountID, Equal<Required<Customer.bAccountID>>>>.Select(m, customer);
                c.DefPMInstanceID = card.PMInstanceID;
                m.CurrentCustomer.Update(c);
                m.Actions.PressSave();
            }
            return card.PMInstanceID.Value;
        }
    }
}
