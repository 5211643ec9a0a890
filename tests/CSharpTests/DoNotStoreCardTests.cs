/*
 * Checks that customers flagged Do Not Store Card never have their stored cards offered or
 * defaulted on payments, cash sales, SO invoices and sales orders, and that the customer screen
 * locks or hides what the flag governs. Helpers create payment methods and stored cards, and tag
 * each card with the document it was entered on. They also open the customer screen as a given
 * user name and set a customer's default card. Offered lists the cards a selector allows, sorted,
 * so the tests can compare whole lists. Each assertion pairs a flagged customer with an unflagged
 * one, or the document's own card with an older stored card.
 */
using System;
using System.Collections;
using System.Linq;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.SO;
using PX.SM;
using Xunit;
using ARCashSale = PX.Objects.AR.Standalone.ARCashSale;

namespace CSharpTests
{
    /// <summary>Do Not Store Card (D1-D2): a flagged customer's stored cards are neither offered nor defaulted.</summary>
    public class DoNotStoreCardTests
    {
        /// <summary>
        /// The constructor runs before every test, so only Do Not Store Card is enabled here.
        /// Card-present features stay as the Host call leaves them.
        /// </summary>
        public DoNotStoreCardTests() { Host.Features(doNotStoreCard: true); }

        static string Method(string id, bool processing = true)
        {
            var graph = PXGraph.CreateInstance<PaymentMethodMaint>();
            // With processing, the method is created as type CCD and requires processing. Without
            // it, the method is type CHK with no processing; the customer-tab test needs that case
            // for a method that stays visible.
            graph.PaymentMethod.Insert(new PaymentMethod { PaymentMethodID = id, PaymentType = processing ? "CCD" : "CHK", ARIsProcessingRequired = processing });
            graph.Actions.PressSave();
            return id;
        }

        /// <summary>A stored card of the customer; docType/docNbr name the document it was entered on.</summary>
        static int? Card(int? customer, string method, string center, string docType = null, string docNbr = null)
        {
            // Each call stores a new card with the same description, valid for two years from
            // today. Null docType and docNbr give a card that is tied to no document; tests use
            // such a card as the "older stored card".
            var graph = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            CustomerPaymentMethod card = graph.CustomerPaymentMethod.Insert(new CustomerPaymentMethod
            {
                BAccountID = customer, PaymentMethodID = method, CCProcessingCenterID = center, ExpirationDate = DateTime.Today.AddYears(2), Descr = "VISA 1111",
            });
            var ext = card.GetExtension<VCPCustomerPaymentMethodExt>();
            ext.UsrCreatedOnDocType = docType;
            ext.UsrCreatedOnDocNumber = docNbr;
            graph.CustomerPaymentMethod.Update(card);
            graph.Actions.PressSave();
            return card.PMInstanceID;
        }

        /// <summary>
        /// Sets the user name on the graph before loading the customer. D2 depends on this to see
        /// the cash-customer field's state differ between a clerk and an administrator.
        /// </summary>
        static CustomerMaint CustomerScreen(int? id, string user = "admin")
        {
            var graph = PXGraph.CreateInstance<CustomerMaint>();
            graph.Accessinfo.UserName = user;
            graph.CurrentCustomer.Current = Customer.PK.Find(graph, id);
            return graph;
        }

        static void DefaultCard(int? customer, int? card)
        {
            var graph = CustomerScreen(customer);
            // The default card is stored on the customer record. D1 sets one for each customer to
            // show that a flagged customer's default is ignored while an unflagged customer's
            // default is used.
            graph.CurrentCustomer.Current.DefPMInstanceID = card;
            graph.CurrentCustomer.Update(graph.CurrentCustomer.Current);
            graph.Actions.PressSave();
        }

        /// <summary>
        /// Lists every card the field's selector allows for the row, as sorted IDs, so the order
        /// the selector returns them in does not matter.
        /// </summary>
        static int?[] Offered<Field>(PXCache cache, object row) where Field : IBqlField
            => PXSelectorAttribute.SelectAll<Field>(cache, row).RowCast<CustomerPaymentMethod>().Select(c => c.PMInstanceID).OrderBy(i => i).ToArray();

        // D1
        [Fact]
        public void OnPaymentsAFlaggedCustomerIsOfferedOnlyThisPaymentsCardAndNoDefault()
        {
            // The flagged customer gets a default card, yet a new payment for them starts with no
            // card (0). Only the card entered on this payment is offered. After SetValue skips the
            // field events, the older card still reads back as 0, and selecting it through
            // SetValueExt is refused.
            string center = Host.FenrerixCenter("DNPMT1");
            string method = Method("DNCARD1");
            int? flagged = CardPresentTests.Customer("DNPMT1", doNotStoreCard: true), plain = CardPresentTests.Customer("DNPMT1B");
            int? flaggedOld = Card(flagged, method, center), plainOld = Card(plain, method, center), plainOther = Card(plain, method, center);
            DefaultCard(flagged, flaggedOld);
            DefaultCard(plain, plainOld);

            var graph = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = graph.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = flagged, PaymentMethodID = method, ProcessingCenterID = center });
            graph.Actions.PressSave();
            Assert.Equal(0, doc.PMInstanceID);
            // This card is created after the payment was saved and carries the payment's type and
            // number, so it counts as entered on this payment.
            int? entered = Card(flagged, method, center, doc.DocType, doc.RefNbr);
            Assert.Equal(new[] { entered }, Offered<ARPayment.pMInstanceID>(graph.Document.Cache, doc));
            graph.Document.Cache.SetValue<ARPayment.pMInstanceID>(doc, flaggedOld);
            Assert.Equal(0, graph.Document.Cache.GetValueExt<ARPayment.pMInstanceID>(doc));
            graph.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, entered);
            Assert.Throws<PXSetPropertyException>(() => graph.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, flaggedOld));

            graph = PXGraph.CreateInstance<ARPaymentEntry>();
            // The unflagged customer's payment defaults to the stored default card, and offers
            // both of that customer's cards. The flagged customer's card is still refused there,
            // since it belongs to someone else.
            doc = graph.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = plain, PaymentMethodID = method, ProcessingCenterID = center });
            Assert.Equal(plainOld, doc.PMInstanceID);
            Assert.Equal(new[] { plainOld, plainOther }, Offered<ARPayment.pMInstanceID>(graph.Document.Cache, doc));
            graph.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, plainOther);
            Assert.Throws<PXSetPropertyException>(() => graph.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, flaggedOld));
        }

        [Fact]
        public void OnCashSalesSOInvoicesAndSalesOrdersAFlaggedCustomerIsOfferedOnlyTheDocumentsCard()
        {
            // The same rule is checked on three document kinds. In each case, only a card tied to
            // that document is offered in the quick-payment dialog, and the older stored card is
            // refused both in the dialog and on the document's own card field.
            string center = Host.FenrerixCenter("DNDOC1");
            string method = Method("DNCARD2");
            int? customer = CardPresentTests.Customer("DNDOC1", doNotStoreCard: true);
            int? stored = Card(customer, method, center);

            var sale = PXGraph.CreateInstance<ARCashSaleEntry>();
            ARCashSale cash = sale.Document.Insert(new ARCashSale { DocType = "CSL", CustomerID = customer, PaymentMethodID = method, ProcessingCenterID = center });
            sale.Actions.PressSave();
            int? card = Card(customer, method, center, cash.DocType, cash.RefNbr);
            Assert.Equal(new[] { card }, Offered<ARCashSale.pMInstanceID>(sale.Document.Cache, cash));
            sale.Document.Cache.SetValueExt<ARCashSale.pMInstanceID>(cash, card);
            Assert.Throws<PXSetPropertyException>(() => sale.Document.Cache.SetValueExt<ARCashSale.pMInstanceID>(cash, stored));

            var invoices = PXGraph.CreateInstance<SOInvoiceEntry>();
            invoices.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, PaymentMethodID = method });
            // The invoice is given both an ARInvoice and an SOInvoice row, and the card is tagged
            // with the SOInvoice's type and number.
            SOInvoice invoice = invoices.SODocument.Insert(new SOInvoice { DocType = "INV", RefNbr = "<NEW>", CustomerID = customer, PaymentMethodID = method });
            invoices.Actions.PressSave();
            card = Card(customer, method, center, invoice.DocType, invoice.RefNbr);
            var invoiceDialog = invoices.GetExtension<PX.Objects.SO.GraphExtensions.SOInvoiceEntryExt.CreatePaymentExt>().QuickPayment;
            SOQuickPayment payment = invoiceDialog.Insert(new SOQuickPayment());
            invoiceDialog.Cache.SetValueExt<SOQuickPayment.processingCenterID>(payment, center);
            Assert.Equal(new[] { card }, Offered<SOQuickPayment.pMInstanceID>(invoiceDialog.Cache, payment));
            invoiceDialog.Cache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, card);
            Assert.Throws<PXSetPropertyException>(() => invoiceDialog.Cache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, stored));
            Assert.Throws<PXSetPropertyException>(() => invoices.SODocument.Cache.SetValueExt<SOInvoice.pMInstanceID>(invoice, stored));

            var orders = PXGraph.CreateInstance<SOOrderEntry>();
            SOOrder order = orders.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = customer, PaymentMethodID = method });
            orders.Actions.PressSave();
            // For orders, the card is tagged with the order type and order number in place of a
            // document type and reference number.
            card = Card(customer, method, center, order.OrderType, order.OrderNbr);
            var orderDialog = orders.GetExtension<PX.Objects.SO.GraphExtensions.SOOrderEntryExt.CreatePaymentExt>().QuickPayment;
            payment = orderDialog.Insert(new SOQuickPayment());
            orderDialog.Cache.SetValueExt<SOQuickPayment.processingCenterID>(payment, center);
            Assert.Equal(new[] { card }, Offered<SOQuickPayment.pMInstanceID>(orderDialog.Cache, payment));
            orderDialog.Cache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, card);
            Assert.Throws<PXSetPropertyException>(() => orderDialog.Cache.SetValueExt<SOQuickPayment.pMInstanceID>(payment, stored));
            Assert.Throws<PXSetPropertyException>(() => orders.Document.Cache.SetValueExt<SOOrder.pMInstanceID>(order, stored));
        }

        // D2
        [Fact]
        public void ACashCustomerIsNotStoredAndOnlyAnAdministratorMayChangeIt()
        {
            // The admin user is put in the Administrator role, and the role is saved first, so the
            // later check on who may change the cash-customer flag can tell the two users apart.
            var roles = new PXGraph();
            roles.Caches[typeof(UsersInRoles)].Insert(new UsersInRoles { Username = "admin", Rolename = "Administrator" });
            roles.Persist();
            int? id = CardPresentTests.Customer("DNCASH1");

            var graph = CustomerScreen(id, "clerk");
            Customer customer = graph.CurrentCustomer.Current;
            // Marking the customer as a cash customer sets Do Not Store Card at once, which the
            // next line checks before the save.
            graph.CurrentCustomer.Cache.SetValueExt<VCPBAccountDNSCExt.usrCashCustomer>(customer, true);
            Assert.True(customer.GetExtension<VCPBAccountDNSCExt>().UsrDoNotStoreCreditCard);
            graph.CurrentCustomer.Update(customer);
            graph.Actions.PressSave();

            // Each user reopens the saved customer. Both still see Do Not Store Card set, and
            // neither can edit that flag. Only admin can edit the cash-customer flag.
            foreach (var (user, canChange) in new[] { ("clerk", false), ("admin", true) })
            {
                graph = CustomerScreen(id, user);
                customer = graph.CurrentCustomer.Current;
                Assert.True(customer.GetExtension<VCPBAccountDNSCExt>().UsrDoNotStoreCreditCard);
                graph.CurrentCustomer.Cache.RaiseRowSelected(customer);
                Assert.Equal(canChange, graph.CurrentCustomer.Cache.GetStateExt<VCPBAccountDNSCExt.usrCashCustomer>(customer).Enabled);
                Assert.False(graph.CurrentCustomer.Cache.GetStateExt<VCPBAccountDNSCExt.usrDoNotStoreCreditCard>(customer).Enabled);
            }
        }

        [Fact]
        public void TheCustomersPaymentMethodsTabHidesAFlaggedCustomersProcessingCards()
        {
            // A flagged customer's tab lists only their check-method entry and hides the card
            // stored on the processing method. The unflagged customer's tab lists both entries.
            string center = Host.FenrerixCenter("DNTAB1");
            string card = Method("DNCARD3"), check = Method("DNCHECK3", processing: false);
            int? flagged = CardPresentTests.Customer("DNTAB1", doNotStoreCard: true), plain = CardPresentTests.Customer("DNTAB1B");
            int? flaggedCheck = Card(flagged, check, null);
            Card(flagged, card, center);
            int?[] plainCards = { Card(plain, card, center), Card(plain, check, null) };

            Assert.Equal(new[] { flaggedCheck }, CustomerScreen(flagged).PaymentMethods.Select().RowCast<CustomerPaymentMethodInfo>().Select(c => c.PMInstanceID));
            Assert.Equal(plainCards, CustomerScreen(plain).PaymentMethods.Select().RowCast<CustomerPaymentMethodInfo>().Select(c => c.PMInstanceID).OrderBy(i => i));
        }
    }
}
