/*
 * Drives the feature-gated graph extensions through the framework's own entry graphs, working each
 * screen as a user would. Each test first sets the feature switch with Host.Features, then builds
 * its set-up through the Shop helpers, whose keys get a fresh counter suffix on every call because
 * all tests share one store. A test then inserts a document, sets fields with SetValueExt so the
 * field events of the extensions run, and asserts on the values, selector lists, field states and
 * actions that result. Offered and Ui read selector rows and field states, and Vault stores a card
 * at a gateway under Host.Gateway so that later authorizations have a real account to charge.
 */
using System;
using System.Linq;
using DalreLia.DACExt;
using DalreLia.DACExt.IxdeVoFeatures;
using DalreLia.GraphExt.IxdeVoFeatures;
using DalreLia.GraphExt.VelocITFeatures;
using DalreLia.OtherClasses;
using PX.Common;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.AR.Standalone;
using PX.Objects.CA;
using PX.Objects.CS;
using PX.Objects.CS.DAC;
using PX.Objects.IN;
using PX.Objects.SO;
using Xunit;
using static CSharpTests.Shop;
using SOInvoiceCreatePayment = PX.Objects.SO.GraphExtensions.SOInvoiceEntryExt.CreatePaymentExt;
using SOOrderCreatePayment = PX.Objects.SO.GraphExtensions.SOOrderEntryExt.CreatePaymentExt;

namespace CSharpTests
{
    /// <summary>
    /// The screen extensions under "Fenrerix Advanced Features" (jobs G1-G12): the switch is turned on through the
    /// features screen, then each screen's graph is worked as a user works it.
    /// </summary>
    public class FeatureScreenTests
    {
        // G1
        [Fact]
        public void FeaturesScreen_SwitchesTheExtensionsOnAndOff_AndPublishingSetsUnsetSwitchesOff()
        {
            // Each assertion builds a new graph after the toggle, so it sees the switch as it
            // stands when that graph is created; a graph made before the toggle is not reused.
            Host.Features(false);
            Assert.Null(PXGraph.CreateInstance<ARPaymentEntry>().GetExtension<VCPARPaymentEntryExt>());
            Host.Features(true);
            Assert.NotNull(PXGraph.CreateInstance<ARPaymentEntry>().GetExtension<VCPARPaymentEntryExt>());

            // A switch that a newer version of the customization adds has no value until it is published.
            var screen = PXGraph.CreateInstance<VCPFeaturesMaint>();
            // The features screen works on a single features row, which is read here, changed and
            // saved again.
            FeaturesSet row = screen.Features.Select();
            // Null, not false, is the state the publishing step has to fill in.
            row.GetExtension<VCPFeatureSetExtensions>().UsrIxdeVoSigCap = null;
            screen.Features.Update(row);
            screen.Actions.PressSave();
            // Runs the publishing step directly, with no screen involved; a fresh graph is then
            // built so the row is read back from the store and not from this screen's cache.
            new VCPCustomPlugin().UpdateDatabase();

            var ext = ((FeaturesSet)PXGraph.CreateInstance<VCPFeaturesMaint>().Features.Select()).GetExtension<VCPFeatureSetExtensions>();
            // The nulled switch comes back false, while the main switch keeps the true value set
            // just above, so publishing fills only switches without a value and leaves set ones
            // alone.
            Assert.Equal((false, true), (ext.UsrIxdeVoSigCap, ext.UsrIxdeVoFeatures));
        }

        [Fact]
        public void WithTheSwitchOff_TheScreensKeepOnlyTheirOwnBehaviour()
        {
            // The method is built with the switch on because Shop.Method writes the
            // VCPPaymentMethod field, and the last assertion of this test shows that extension is
            // null with the switch off, so the helper would fail there.
            Host.Features(true);
            string center = Key("P");
            string method = Method(false, (center, true));
            int customer = Customer();
            Host.Features(false);

            var payments = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment payment = payments.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = customer });
            payments.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(payment, method);
            // The method has a default center, yet nothing copies it to the payment once the
            // switch is off.
            Assert.Null(payment.ProcessingCenterID);
            // nameof ties the checked action name to the extension member, so renaming the member
            // keeps these checks in step.
            Assert.DoesNotContain(nameof(VCPSOOrderEntryExt.NewCard), PXGraph.CreateInstance<SOOrderEntry>().Actions.Keys);
            Assert.DoesNotContain(nameof(VCPARInvoiceEntryExt.NewCard), PXGraph.CreateInstance<ARInvoiceEntry>().Actions.Keys);
            // With the switch off, neither the graph extensions nor the DAC extension on a bare
            // PaymentMethod row are attached.
            Assert.Null(PXGraph.CreateInstance<CustomerPaymentMethodMaint>().GetExtension<VCPCustomerPaymentMethodMaintExt>());
            Assert.Null(PXGraph.CreateInstance<SOOrderEntry>().GetExtension<VCPSOCreatePaymentExt>());
            Assert.Null(new PaymentMethod().GetExtension<VCPPaymentMethod>());
        }

        // G2: the chain runs customer default card, branch, company, payment method default.
        [Fact]
        public void Payments_TakeTheBranchCenter_AndLoseTheCardWhenTheCenterChanges()
        {
            // Called without an argument, as in every later test; the assertions that follow
            // depend on the extensions being active.
            Host.Features();
            string branchCenter = Key("P"), other = Key("P");
            // The method's default center and the company's center are each a separate fresh key,
            // so a match with branchCenter can only come from the branch.
            string method = Method(false, (Key("P"), true));
            int branch = Branch(Company(Key("P")), branchCenter);
            int customer = Customer();
            // The card is stored but not made the customer's default, so the first step of the
            // chain gives nothing and the branch is the first step that supplies a center.
            int card = Card(customer, method, branchCenter);

            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = customer, BranchID = branch });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
            // The branch center wins over both the company center and the method default.
            Assert.Equal(branchCenter, doc.ProcessingCenterID);
            g.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, card);
            Assert.Equal(card, doc.PMInstanceID);
            // other is a center on which the customer holds no stored card.
            g.Document.Cache.SetValueExt<ARPayment.processingCenterID>(doc, other);
            // Moving to a center the card is not stored on clears the card instead of leaving a
            // mismatched pair.
            Assert.Null(doc.PMInstanceID);
        }

        [Fact]
        public void Invoices_TakeTheCenterOfTheCustomersDefaultCard_AndFillAnEmptyCenterFromTheCard()
        {
            Host.Features();
            string cardCenter = Key("P"), otherCenter = Key("P");
            string method = Method(false, (Key("P"), true));
            // The branch has a center of its own, so the expected card center shows that the
            // customer's default card ranks above the branch.
            int branch = Branch(Company(), Key("P"));
            int customer = Customer();
            Card(customer, method, cardCenter, isDefault: true);
            // A second card on another center, not the default; it is used below as the card an
            // imported invoice carries.
            int other = Card(customer, method, otherCenter);

            var g = PXGraph.CreateInstance<ARInvoiceEntry>();
            ARInvoice doc = g.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, BranchID = branch });
            g.Document.Cache.SetValueExt<ARInvoice.paymentMethodID>(doc, method);
            // The invoice keeps its center in the VCPARRegister extension field and not in a base
            // field.
            Assert.Equal(cardCenter, doc.GetExtension<VCPARRegister>().UsrCCProcessingCenterID);

            // An invoice saved with a card but no center (e.g. by an import) gets the card's center on its next update.
            g.Document.Cache.SetValue<VCPARRegister.usrCCProcessingCenterID>(doc, null);
            // Assigning the card directly, like SetValue on the line above, raises no field
            // events, so the center can only be filled by the row update on the next line.
            doc.PMInstanceID = other;
            doc = g.Document.Update(doc);
            // The center now matches the card's own center, not the default card's, so the value
            // is taken from the card the invoice holds.
            Assert.Equal(otherCenter, doc.GetExtension<VCPARInvoice>().UsrCCProcessingCenterID);
        }

        [Fact]
        public void CashSales_TakeTheCompanyCenterWhenTheBranchHasNone()
        {
            Host.Features();
            string companyCenter = Key("P");
            string method = Method(false, (Key("P"), true));
            // The branch gets no center, so the chain passes over it to the company.
            int branch = Branch(Company(companyCenter));
            int customer = Customer();

            var g = PXGraph.CreateInstance<ARCashSaleEntry>();
            ARCashSale doc = g.Document.Insert(new ARCashSale { DocType = "CSL", CustomerID = customer, BranchID = branch });
            g.Document.Cache.SetValueExt<ARCashSale.paymentMethodID>(doc, method);
            // The method's default center is a different key, so companyCenter shows the company
            // step is tried before the method default.
            Assert.Equal(companyCenter, doc.ProcessingCenterID);
        }

        [Fact]
        public void SalesOrders_TakeTheWarehouseCenter_AndTheirPaymentDialogTakesTheOrders()
        {
            Host.Features();
            string siteCenter = Key("P"), branchCenter = Key("P");
            // Both the warehouse and the branch center are linked to the method but not flagged
            // default; only the third, unnamed center is the default.
            string method = Method(false, (siteCenter, false), (branchCenter, false), (Key("P"), true));
            int branch = Branch(Company(), branchCenter);
            int customer = Customer();
            var sites = PXGraph.CreateInstance<SOOrderEntry>();
            // The warehouse row is inserted through an order graph's cache, which gives access to
            // the INSite cache without a separate warehouse screen.
            var site = (INSite)sites.Caches[typeof(INSite)].Insert(new INSite());
            site.GetExtension<VCPINSiteExt>().UsrProcessingCenter = siteCenter;
            sites.Actions.PressSave();

            var g = PXGraph.CreateInstance<SOOrderEntry>();
            SOOrder order = g.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = customer, BranchID = branch, DefaultSiteID = site.SiteID });
            g.Document.Cache.SetValueExt<SOOrder.paymentMethodID>(order, method);
            // The branch also has a center, so this shows the order's warehouse center ranks above
            // the branch.
            Assert.Equal(siteCenter, order.GetExtension<VCPSOOrder>().UsrCCProcessingCenterID);

            var dialog = g.GetExtension<SOOrderCreatePayment>().QuickPayment;
            SOQuickPayment payment = dialog.Insert(new SOQuickPayment());
            dialog.Cache.SetValueExt<SOQuickPayment.paymentMethodID>(payment, method);
            // The quick-payment dialog takes the order's center, not a new lookup from the chain.
            Assert.Equal(siteCenter, payment.ProcessingCenterID);
        }

        [Fact]
        public void SOInvoices_TakeTheBranchCenterAndCardCashAccount_WhileTheirDialogSkipsABranchCenterNotServingItsMethod()
        {
            Host.Features();
            string branchCenter = Key("P"), methodCenter = Key("P");
            string method = Method(false, (Key("P"), true)), dialogMethod = Method(false, (methodCenter, true));
            // The cash account is linked to the method, and the branch then names it as its card
            // cash account.
            int cash = CashAccount(method);
            int branch = Branch(Company(), branchCenter, cash);
            var g = PXGraph.CreateInstance<SOInvoiceEntry>();
            ARInvoice doc = g.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = Customer(), BranchID = branch });
            // The SO invoice row carries the same DocType and RefNbr as the AR invoice, so both
            // rows describe one document.
            SOInvoice so = g.SODocument.Insert(new SOInvoice { DocType = doc.DocType, RefNbr = doc.RefNbr, CustomerID = doc.CustomerID });
            g.SODocument.Cache.SetValueExt<SOInvoice.paymentMethodID>(so, method);
            // The method lists only its own default center, yet the SO invoice takes the branch
            // center and the branch's card cash account.
            Assert.Equal((branchCenter, cash), (so.GetExtension<VCPSOInvoice>().UsrCCProcessingCenterID, so.CashAccountID));

            var dialog = g.GetExtension<SOInvoiceCreatePayment>().QuickPayment;
            SOQuickPayment payment = dialog.Insert(new SOQuickPayment());
            // A new dialog row starts with the document's center.
            Assert.Equal(branchCenter, payment.ProcessingCenterID);
            dialog.Cache.SetValueExt<SOQuickPayment.paymentMethodID>(payment, dialogMethod);
            // dialogMethod is linked only to methodCenter, so the branch center is passed over and
            // the dialog falls back to that method's default.
            Assert.Equal(methodCenter, payment.ProcessingCenterID);
        }

        // G3
        [Fact]
        public void CashSales_TakeTheBranchCardCashAccountWhenTheyUseTheBranchCenter()
        {
            Host.Features();
            string center = Key("P");
            string method = Method(false, (center, true));
            int cash = CashAccount(method);
            // Here the branch center is also the method's default, which is the case in which the
            // branch card cash account applies.
            int branch = Branch(Company(), center, cash);
            var g = PXGraph.CreateInstance<ARCashSaleEntry>();
            ARCashSale doc = g.Document.Insert(new ARCashSale { DocType = "CSL", CustomerID = Customer(), BranchID = branch });
            g.Document.Cache.SetValueExt<ARCashSale.paymentMethodID>(doc, method);
            Assert.Equal((center, cash), (doc.ProcessingCenterID, doc.CashAccountID));
        }

        [Fact]
        public void Branches_OfferTheCashAccountsOfTheirCenter_ClearItWhenTheCenterChanges_AndDocumentsTakeIt()
        {
            Host.Features();
            string center = Key("P"), other = Key("P");
            string method = Method(false, (center, true)), otherMethod = Method(false, (other, true));
            // The first two cash accounts share GL account 880001; otherAccount belongs to a
            // method served by the other center.
            int account = CashAccount(method, 880001), sharingItsGLAccount = CashAccount(method, 880001), otherAccount = CashAccount(otherMethod);

            var branches = PXGraph.CreateInstance<BranchMaint>();
            var branch = branches.BAccount.Insert(new BranchMaint.BranchBAccount { AcctCD = Key("B") });
            branches.BAccount.Cache.SetValueExt<VCPBAccountExt.usrProcessingCenter>(branch, center);
            // SelectAll evaluates the selector of the card cash account field for this row, giving
            // the list its lookup would show for the current center.
            var offered = PXSelectorAttribute.SelectAll<VCPBAccountExt.usrCCCashAccountID>(branches.BAccount.Cache, branch).RowCast<CashAccount>().Select(a => a.CashAccountID);
            Assert.Contains(account, offered);
            // Two cash accounts on one GL account are both offered, so the list is not reduced to
            // one entry per GL account.
            Assert.Contains(sharingItsGLAccount, offered);
            Assert.DoesNotContain(otherAccount, offered);
            branches.BAccount.Cache.SetValueExt<VCPBAccountExt.usrCCCashAccountID>(branch, account);
            branches.BAccount.Cache.SetValueExt<VCPBAccountExt.usrProcessingCenter>(branch, other);
            // Changing the center clears an account chosen for the old center.
            Assert.Null(branch.GetExtension<VCPBAccountExt>().UsrCCCashAccountID);
            branches.BAccount.Cache.SetValueExt<VCPBAccountExt.usrProcessingCenter>(branch, center);
            branches.BAccount.Cache.SetValueExt<VCPBAccountExt.usrCCCashAccountID>(branch, account);
            // The center and account are set again before saving, since the change above left the
            // account empty.
            branches.Actions.PressSave();
            // The GL branch row is inserted only after the save, so it takes the account's saved
            // BAccountID.
            var gl = (PX.Objects.GL.Branch)branches.Caches[typeof(PX.Objects.GL.Branch)].Insert(new PX.Objects.GL.Branch { BAccountID = branch.BAccountID, OrganizationID = Company() });
            branches.Actions.PressSave();

            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = Customer(), BranchID = gl.BranchID });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
            // The payment on that branch gets both the branch center and the branch's card cash
            // account.
            Assert.Equal((center, account), (doc.ProcessingCenterID, doc.CashAccountID));
        }

        [Fact]
        public void Companies_ClearTheCashAccountWhenTheCenterChanges()
        {
            Host.Features();
            string center = Key("P");
            string method = Method(false, (center, true));
            // The method is new, so these two cash accounts are the only ones linked to it.
            int account = CashAccount(method, 880002), sharingItsGLAccount = CashAccount(method, 880002);
            var g = PXGraph.CreateInstance<OrganizationMaint>();
            var company = g.BAccount.Insert(new OrganizationBAccount { AcctCD = Key("O") });
            g.BAccount.Cache.SetValueExt<VCPBAccountExt.usrProcessingCenter>(company, center);
            // Sequence equality also checks order: the two accounts are expected in the order they
            // were created, and no others are offered.
            Assert.Equal(new int?[] { account, sharingItsGLAccount },
                PXSelectorAttribute.SelectAll<VCPBAccountExt.usrCCCashAccountID>(g.BAccount.Cache, company).RowCast<CashAccount>().Select(a => a.CashAccountID));
            g.BAccount.Cache.SetValueExt<VCPBAccountExt.usrCCCashAccountID>(company, account);
            g.BAccount.Cache.SetValueExt<VCPBAccountExt.usrProcessingCenter>(company, Key("P"));
            // The company form clears the account on a center change just as the branch form does.
            Assert.Null(company.GetExtension<VCPBAccountExt>().UsrCCCashAccountID);
        }

        // G4
        [Fact]
        public void SalesOrders_NewCardOpensCustomerPaymentMethodsPrefilled_AndTheSavedCardComesBackToTheOrder()
        {
            Host.Features();
            string center = Host.FenrerixCenter(Key("F"));
            string method = Method(false, (center, true));
            int customer = Customer();
            var g = PXGraph.CreateInstance<SOOrderEntry>();
            // The order gets a nonzero unpaid balance and is saved before NewCard, because a later
            // test shows NewCard opens nothing for an unsaved document or one without an amount.
            SOOrder order = g.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = customer, CuryUnpaidBalance = 25m });
            g.Document.Cache.SetValueExt<SOOrder.paymentMethodID>(order, method);
            g.Actions.PressSave();

            // Opening the card screen is signalled by PXPopupRedirectException; catching it gives
            // the graph the popup would show.
            var popup = Assert.Throws<PXPopupRedirectException>(() => g.Actions["NewCard"].Press());
            var cards = (CustomerPaymentMethodMaint)popup.Graph;
            CustomerPaymentMethod card = cards.CustomerPaymentMethod.Current;
            var origin = card.GetExtension<VCPCustomerPaymentMethodExt>();
            // The new card arrives prefilled with the order's customer, method and center, and
            // records the order type and number it was created from.
            Assert.Equal((customer, method, center, "SO", order.OrderNbr),
                (card.BAccountID, card.PaymentMethodID, card.CCProcessingCenterID, origin.UsrCreatedOnDocType, origin.UsrCreatedOnDocNumber));
            // An expiration date is set before saving; the card selector tested under G5 offers
            // only cards that have one.
            card.ExpirationDate = new DateTime(2030, 12, 31);
            cards.CustomerPaymentMethod.Update(card);
            cards.Actions.PressSave();

            // The order screen is reloaded when the popup closes.
            g.Cancel.Press();
            // Cancel drops the cached order, and Search reads it back from the store, so
            // PMInstanceID here is the value written to the order when the card was saved.
            order = g.Document.Current = g.Document.Search<SOOrder.orderNbr>(order.OrderNbr);
            Assert.Equal(card.PMInstanceID, order.PMInstanceID);
            var dialog = g.GetExtension<SOOrderCreatePayment>().QuickPayment;
            SOQuickPayment payment = dialog.Insert(new SOQuickPayment());
            dialog.Cache.SetValueExt<SOQuickPayment.paymentMethodID>(payment, method);
            // The dialog takes both the order's center and the card written back to it.
            Assert.Equal((center, card.PMInstanceID), (payment.ProcessingCenterID, payment.PMInstanceID));
        }

        [Fact]
        public void Invoices_NewCardSavesTheInvoiceFirst_AndTheSavedCardIsWrittenBackToIt()
        {
            Host.Features();
            string center = Host.FenrerixCenter(Key("F"));
            string method = Method(false, (center, true));
            int customer = Customer();
            var g = PXGraph.CreateInstance<ARInvoiceEntry>();
            ARInvoice doc = g.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, CuryUnpaidBalance = 50m });
            g.Document.Cache.SetValueExt<ARInvoice.paymentMethodID>(doc, method);
            g.Actions.PressSave();

            // The invoice is saved before the press, as required for NewCard to open anything.
            var cards = (CustomerPaymentMethodMaint)Assert.Throws<PXPopupRedirectException>(() => g.Actions["NewCard"].Press()).Graph;
            CustomerPaymentMethod card = cards.CustomerPaymentMethod.Current;
            Assert.Equal((center, "INV", doc.RefNbr), (card.CCProcessingCenterID, card.GetExtension<VCPCustomerPaymentMethodExt>().UsrCreatedOnDocType,
                card.GetExtension<VCPCustomerPaymentMethodExt>().UsrCreatedOnDocNumber));
            cards.Actions.PressSave();
            // A new graph reads the invoice from the store, so the card found there was persisted
            // by the card screen's save and is not a cached change.
            ARInvoice saved = PXSelect<ARInvoice, Where<ARInvoice.refNbr, Equal<Required<ARInvoice.refNbr>>>>.Select(PXGraph.CreateInstance<ARInvoiceEntry>(), doc.RefNbr);
            Assert.Equal(card.PMInstanceID, saved.PMInstanceID);
        }

        [Fact]
        public void NewCard_OpensNothingForAnUnsavedDocumentOrADocumentWithoutAmount()
        {
            Host.Features();
            string method = Method(false, (Key("P"), true));
            int customer = Customer();
            var sales = PXGraph.CreateInstance<ARCashSaleEntry>();
            ARCashSale sale = sales.Document.Insert(new ARCashSale { DocType = "CSL", CustomerID = customer, CuryDocBal = 10m });
            sales.Document.Cache.SetValueExt<ARCashSale.paymentMethodID>(sale, method);
            // An open popup would throw PXPopupRedirectException, so getting past this line
            // already shows nothing opened.
            sales.Actions["NewCard"].Press();
            // The sale keeps its unsaved placeholder number, so the action did not save it first.
            Assert.Equal("<NEW>", sale.RefNbr);

            var invoices = PXGraph.CreateInstance<ARInvoiceEntry>();
            ARInvoice doc = invoices.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, CuryUnpaidBalance = 0m });
            invoices.Document.Cache.SetValueExt<ARInvoice.paymentMethodID>(doc, method);
            invoices.Actions.PressSave();
            invoices.Actions["NewCard"].Press();
            // For a saved invoice with a zero unpaid balance, the action puts this error on the
            // balance field instead of opening the popup.
            Assert.Equal("Please Enter Payment Amount.", PXUIFieldAttribute.GetError<ARInvoice.curyUnpaidBalance>(invoices.Document.Cache, doc));
            // The customer is new, so an empty result shows no card was created for it.
            Assert.Empty(PXSelect<CustomerPaymentMethod, Where<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>>>.Select(invoices, customer));
        }

        // G5
        [Fact]
        public void Payments_CardSelectorOffersTheCustomersActiveDatedCardsOfTheMethodAndCenter()
        {
            Host.Features();
            string center = Key("P");
            string method = Method(false, (center, true));
            int customer = Customer();
            int good = Card(customer, method, center);
            // Cards that must be left out: another center, no expiration date, another customer,
            // and an inactive one.
            Card(customer, method, Key("P"));
            Card(customer, method, center, expires: false);
            Card(Customer(), method, center);
            int inactive = Card(customer, method, center, active: false);

            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = customer });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
            // Of the five cards only the active, dated card of this customer on this center is
            // offered.
            Assert.Equal(new int?[] { good }, Offered<ARPayment.pMInstanceID>(g.Document.Cache, doc));
            // A card that was made inactive stays on the payments that use it.
            g.Document.Cache.SetValue<ARPayment.pMInstanceID>(doc, inactive);
            // The inactive card is added to the list only because the payment already holds it.
            Assert.Equal(new int?[] { good, inactive }, Offered<ARPayment.pMInstanceID>(g.Document.Cache, doc));
        }

        [Fact]
        public void SalesOrders_CardSelectorsFollowTheOrderCenterAndTheDialogCenter()
        {
            Host.Features();
            string center = Key("P"), other = Key("P");
            string method = Method(false, (center, true), (other, false));
            int customer = Customer();
            int card = Card(customer, method, center), otherCard = Card(customer, method, other);
            var g = PXGraph.CreateInstance<SOOrderEntry>();
            SOOrder order = g.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = customer });
            g.Document.Cache.SetValueExt<SOOrder.paymentMethodID>(order, method);
            // The order's center is the method default, so only the card stored on that center is
            // offered.
            Assert.Equal(new int?[] { card }, Offered<SOOrder.pMInstanceID>(g.Document.Cache, order));
            var dialog = g.GetExtension<SOOrderCreatePayment>().QuickPayment;
            SOQuickPayment payment = dialog.Insert(new SOQuickPayment());
            // Setting the dialog's center to the second center switches the dialog's list to the
            // card on that center.
            dialog.Cache.SetValueExt<SOQuickPayment.processingCenterID>(payment, other);
            Assert.Equal(new int?[] { otherCard }, Offered<SOQuickPayment.pMInstanceID>(dialog.Cache, payment));
        }

        /// <summary>
        /// Lists the card ids a selector would offer for the row's current values, sorted ascending
        /// so that comparisons do not depend on the order the selector returns them in.
        /// </summary>
        static int?[] Offered<TField>(PXCache cache, object row) where TField : IBqlField
            => PXSelectorAttribute.SelectAll<TField>(cache, row).RowCast<CustomerPaymentMethod>().Select(c => c.PMInstanceID).OrderBy(i => i).ToArray();

        // G6
        [Fact]
        public void Payments_LockCenterAndCardOnceAuthorized_AndHideTheCenterForOtherMethods()
        {
            Host.Features();
            string method = Method(false, (Key("P"), true));
            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = Customer() });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
            // RowSelected handlers set enabled and visible states, and inserting or setting values
            // here does not raise them, so each check raises the event first.
            g.Document.Cache.RaiseRowSelected(doc);
            Assert.Equal((true, true), (Ui<ARPayment.processingCenterID>(g, doc).Enabled, Ui<ARPayment.pMInstanceID>(g, doc).Enabled));
            // Marked authorized by direct assignment; only the state the RowSelected handler reads
            // matters for this check.
            doc.IsCCAuthorized = true;
            g.Document.Cache.RaiseRowSelected(doc);
            // Once the payment is authorized, both the center and the card are locked.
            Assert.Equal((false, false), (Ui<ARPayment.processingCenterID>(g, doc).Enabled, Ui<ARPayment.pMInstanceID>(g, doc).Enabled));

            var checks = PXGraph.CreateInstance<PaymentMethodMaint>();
            checks.PaymentMethod.Insert(new PaymentMethod { PaymentMethodID = Key("K"), PaymentType = "CHK" });
            checks.Actions.PressSave();
            // The check method has no processing centers linked, unlike the card method used
            // above.
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, checks.PaymentMethod.Current.PaymentMethodID);
            g.Document.Cache.RaiseRowSelected(doc);
            // For a method of another payment type the center field is hidden, not merely
            // disabled.
            Assert.False(Ui<ARPayment.processingCenterID>(g, doc).Visible);
        }

        /// <summary>
        /// GetStateExt returns the field state, whose Enabled and Visible reflect the last
        /// RowSelected pass.
        /// </summary>
        static PXFieldState Ui<TField>(ARPaymentEntry g, ARPayment doc) where TField : IBqlField => g.Document.Cache.GetStateExt<TField>(doc);

        [Fact]
        public void Refunds_WithoutACenterTakeTheCenterOfTheOriginalTransaction()
        {
            Host.Features();
            string center = Key("P"), tran = Key("T");
            // The method has no centers linked, so any center on the refund can only come from the
            // transaction.
            string method = Method();
            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            // An approved processing transaction on another payment, whose external number is
            // tran; the refund below refers to it through RefTranExtNbr.
            g.Caches[typeof(CCProcTran)].Insert(new CCProcTran { DocType = ARDocType.Payment, RefNbr = Key("R"), ProcessingCenterID = center, TranType = "AAC", TranStatus = "APR", PCTranNumber = tran });
            g.Actions.PressSave();
            ARPayment refund = g.Document.Insert(new ARPayment { DocType = ARDocType.Refund, CustomerID = Customer(), RefTranExtNbr = tran });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(refund, method);
            // The refund takes the transaction's center and is also marked as a card payment.
            Assert.Equal((center, true), (refund.ProcessingCenterID, refund.IsCCPayment));
        }

        [Fact]
        public void PaymentsCreatedFromAnInvoice_TakeTheCenterOfItsCard()
        {
            Host.Features();
            string center = Key("P");
            // Again a method with no centers, so the payment's center has to come from the card.
            string method = Method();
            int customer = Customer();
            int card = Card(customer, method, center);
            var invoices = PXGraph.CreateInstance<ARInvoiceEntry>();
            ARInvoice invoice = invoices.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, PaymentMethodID = method, PMInstanceID = card, CuryUnpaidBalance = 20m });
            invoices.Actions.PressSave();

            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            // CreatePayment builds the payment from the saved invoice, copying its method and
            // card.
            g.CreatePayment(invoice, null, DateTime.Today, null, false, ARDocType.Payment);
            Assert.Equal((card, center), (g.Document.Current.PMInstanceID, g.Document.Current.ProcessingCenterID));
        }

        // G7
        [Fact]
        public void AchMethods_RenameTheCardActionsOfPayments_AndHideAuthorize()
        {
            Host.Features();
            string method = Method(ach: true, (Key("P"), true));
            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = Customer() });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
            g.Document.Cache.RaiseRowSelected(doc);
            var actions = g.Actions;
            // With an ACH method, authorize and capture-only are hidden after RowSelected has run.
            Assert.Equal((false, false), (actions["authorizeCCPayment"].GetVisible(), actions["captureOnlyCCPayment"].GetVisible()));
            // Five card actions keep their names but show ACH captions, compared pairwise in this
            // order.
            Assert.Equal(new[] { "Capture ACH Payment", "Refund ACH Payment", "Record ACH Payment", "Void ACH Payment", "Validate ACH Payment" },
                new[] { "captureCCPayment", "creditCCPayment", "recordCCPayment", "voidCCPayment", "validateCCPayment" }.Select(a => actions[a].GetCaption()));
        }

        [Fact]
        public void AchMethods_HideAuthorizeInThePaymentDialogsOfSalesOrdersAndSOInvoices()
        {
            Host.Features();
            string method = Method(ach: true, (Key("P"), true));
            var g = PXGraph.CreateInstance<SOOrderEntry>();
            // The method is set in the inserted row itself, so the dialog reads it from the order.
            g.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = Customer(), PaymentMethodID = method });
            var dialog = g.GetExtension<SOOrderCreatePayment>();
            dialog.QuickPayment.Cache.RaiseRowSelected(dialog.QuickPayment.Insert(new SOQuickPayment()));
            Assert.False(dialog.createPaymentAuthorize.GetVisible());

            var invoices = PXGraph.CreateInstance<SOInvoiceEntry>();
            int customer = Customer();
            invoices.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, PaymentMethodID = method });
            // The SO invoice row is keyed to the unsaved AR invoice through its placeholder
            // number.
            invoices.SODocument.Insert(new SOInvoice { DocType = "INV", RefNbr = "<NEW>", CustomerID = customer, PaymentMethodID = method });
            var invoiceDialog = invoices.GetExtension<SOInvoiceCreatePayment>();
            invoiceDialog.QuickPayment.Cache.RaiseRowSelected(invoiceDialog.QuickPayment.Insert(new SOQuickPayment()));
            Assert.False(invoiceDialog.createPaymentAuthorize.GetVisible());
        }

        // G8
        [Fact]
        public void Payments_NewCardToggleAsksForANewCard_AndSavesItWhenTheCustomerClassForcesIt()
        {
            Host.Features();
            string center = Host.FenrerixCenter(Key("F"));
            var centers = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            CCProcessingCenter pc = centers.ProcessingCenter.Search<CCProcessingCenter.processingCenterID>(center);
            // The center is made to allow saving profiles, a setting the toggle's card saving
            // relies on.
            pc.AllowSaveProfile = true;
            centers.ProcessingCenter.Update(pc);
            centers.Actions.PressSave();
            string method = Method(false, (center, true));
            // Shop.Customer sets a new class's SavePaymentProfiles to the first letter of the
            // class id, so the F prefix chooses that setting while Key keeps the id unique.
            int customer = Customer("F" + Key(""));
            int card = Card(customer, method, center);

            var g = PXGraph.CreateInstance<ARPaymentEntry>();
            ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = customer });
            g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
            g.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, card);
            // Updates by a table of field names to values, as a screen post sends them, instead of
            // SetValueExt on a typed field.
            g.Document.Cache.Update(null, new System.Collections.Hashtable { ["NewCard"] = true });
            Assert.Equal((true, true), (doc.NewCard, doc.SaveCard));
            // Turning the toggle on drops the stored card that was chosen, and the customer class
            // turns SaveCard on.
            Assert.NotEqual(card, doc.PMInstanceID);
            g.Document.Cache.Update(null, new System.Collections.Hashtable { ["NewCard"] = false });
            // Turning the toggle off turns SaveCard off as well.
            Assert.False(doc.SaveCard);
        }

        // G9
        [Fact]
        public void SalesOrders_CreateAndAuthorizePaysWithTheDialogsCenterCardAndCashAccount()
        {
            Host.Features();
            string center = Host.FenrerixCenter(Key("F"));
            string method = Method(false, (center, true));
            int cash = CashAccount(method);
            int branch = Branch(Company(), center, cash);
            int customer = Customer();
            // The card's CCPID detail holds a vault id created at the gateway, so the
            // authorization below charges a stored account.
            int card = Card(customer, method, center, profile: Vault());

            var g = PXGraph.CreateInstance<SOOrderEntry>();
            SOOrder order = g.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = customer, BranchID = branch, CuryUnpaidBalance = 40m });
            g.Document.Cache.SetValueExt<SOOrder.paymentMethodID>(order, method);
            g.Document.Cache.SetValueExt<SOOrder.pMInstanceID>(order, card);
            // The order is saved so that the payment created from the dialog has a saved order to
            // apply to.
            g.Actions.PressSave();
            var dialog = g.GetExtension<SOOrderCreatePayment>();
            SOQuickPayment quick = dialog.QuickPayment.Insert(new SOQuickPayment());
            // A new dialog row takes the center, the card and the branch's card cash account from
            // the order.
            Assert.Equal((center, card, cash), (quick.ProcessingCenterID, quick.PMInstanceID, quick.CashAccountID));
            dialog.createPaymentAuthorize.Press();

            // The customer is new, so the first payment found for it is the one the dialog just
            // created.
            ARPayment paid = PXSelect<ARPayment, Where<ARPayment.customerID, Equal<Required<ARPayment.customerID>>>>.Select(g, customer);
            Assert.Equal((center, card, cash, true), (paid.ProcessingCenterID, paid.PMInstanceID, paid.CashAccountID, paid.IsCCAuthorized));
        }

        [Fact]
        public void SOInvoices_NewCardIsPickedByTheirPaymentDialog_WhichPaysWithItsCenterAndCard()
        {
            Host.Features();
            string center = Host.FenrerixCenter(Key("F"));
            string method = Method(false, (center, true));
            int customer = Customer();
            var g = PXGraph.CreateInstance<SOInvoiceEntry>();
            ARInvoice doc = g.Document.Insert(new ARInvoice { DocType = "INV", CustomerID = customer, CuryUnpaidBalance = 35m });
            SOInvoice so = g.SODocument.Insert(new SOInvoice { DocType = doc.DocType, RefNbr = doc.RefNbr, CustomerID = customer });
            g.SODocument.Cache.SetValueExt<SOInvoice.paymentMethodID>(so, method);
            // Saved first so that NewCard opens the card screen.
            g.Actions.PressSave();

            var cards = (CustomerPaymentMethodMaint)Assert.Throws<PXPopupRedirectException>(() => g.Actions["NewCard"].Press()).Graph;
            CustomerPaymentMethod card = cards.CustomerPaymentMethod.Current;
            Assert.Equal((method, center, doc.RefNbr), (card.PaymentMethodID, card.CCProcessingCenterID, card.GetExtension<VCPCustomerPaymentMethodExt>().UsrCreatedOnDocNumber));
            card.ExpirationDate = new DateTime(2030, 12, 31);
            // The card's CCPID detail is given a vault id before the save, so the card can be
            // authorized below.
            cards.Details.Cache.Cached.RowCast<CustomerPaymentMethodDetail>().Single(d => d.PMInstanceID == card.PMInstanceID && d.DetailID == "CCPID").Value = Vault();
            cards.CustomerPaymentMethod.Update(card);
            cards.Actions.PressSave();

            // The dialog opened on the invoice still on screen shows the card made from it.
            var dialog = g.GetExtension<SOInvoiceCreatePayment>();
            SOQuickPayment quick = dialog.QuickPayment.Insert(new SOQuickPayment());
            // GetValueExt runs the field's defaulting and display logic, so the card is found
            // without having been set on the dialog row.
            Assert.Equal(card.PMInstanceID, dialog.QuickPayment.Cache.GetValueExt<SOQuickPayment.pMInstanceID>(quick));
            dialog.createPaymentAuthorize.Press();
            ARPayment paid = PXSelect<ARPayment, Where<ARPayment.customerID, Equal<Required<ARPayment.customerID>>>>.Select(g, customer);
            Assert.Equal((center, card.PMInstanceID, true), (paid.ProcessingCenterID, paid.PMInstanceID, paid.IsCCAuthorized));
        }

        /// <summary>A card stored earlier at the Fenrerix gateway: the id of its account vault.</summary>
        static string Vault(string expires = "1230")
            => new Fenrerix.Wrappers.MiteNo.Client { URL = Host.Gateway + "/fenrerix/api", DeveloperID = "dev-1", UserID = "user-1", UserApiKey = "api-key-1", LocationID = "loc-1" }
                .CreateVaultCC("", "cc", "loc-1", "4111111111111111", expires).id;

        // G10
        [Fact]
        public void CustomerPaymentMethods_CreateTheGatewayProfile_RegisterATypedCard_AndKeepItsGatewayToken()
        {
            Host.Features();
            string center = Host.CardConnectCenter(Key("K"));
            string method = Method(false, (center, true));
            var g = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            CustomerPaymentMethod card = g.CustomerPaymentMethod.Insert(new CustomerPaymentMethod
                { BAccountID = Customer(), PaymentMethodID = method, CCProcessingCenterID = center, ExpirationDate = new DateTime(2030, 12, 31) });
            // A made-up profile id is entered; the extension replaces it with a profile that
            // exists at the gateway.
            g.CustomerPaymentMethod.Cache.SetValueExt<CustomerPaymentMethod.customerCCPID>(card, "NOSUCHPROFILE");
            string profile = card.CustomerCCPID;
            Assert.NotEqual("NOSUCHPROFILE", profile);
            Assert.False(string.IsNullOrEmpty(profile));

            // Finds one detail row of this card by its id in the cache; Single throws if it is
            // absent or repeated.
            CustomerPaymentMethodDetail Detail(string id) => g.Details.Cache.Cached.RowCast<CustomerPaymentMethodDetail>().Single(d => d.PMInstanceID == card.PMInstanceID && d.DetailID == id);
            // SetValueExt raises the field events, so the typed card data is handled by the
            // extension as it is entered.
            g.Details.Cache.SetValueExt<CustomerPaymentMethodDetail.value>(Detail("TOKEN"), "{\"token\":\"4111111111111111\",\"expDate\":\"1230\",\"CVV\":\"123\"}");
            g.Actions.PressSave();
            string ccpid = Detail("CCPID").Value;
            // CCPID is saved as the profile id, a tilde and a second part; that second part is
            // passed with the profile to the gateway below.
            Assert.StartsWith(profile + "~", ccpid);
            var gateway = new IxdeVo.Wrappers.CardConnectApi.CardConnect.CardConnect(Host.Gateway + "/cardconnect/rest") { MerchantId = "800000000001", UserName = "testuser", Password = "testpass" };
            // The saved TOKEN equals the token the gateway holds for that profile, so the typed
            // value is not what is kept.
            Assert.Equal(gateway.ProfileGet(profile, ccpid.Split('~')[1]).token, Detail("TOKEN").Value);

            // A card that the gateway refuses is not kept as typed; a method saved without its gateway ids saves.
            var typed = "{\"token\":\"4111111111111112\",\"expDate\":\"1230\",\"CVV\":\"123\"}";
            // The refused entry throws with this message, and the next line shows TOKEN still
            // holds the gateway's token.
            Assert.Equal("Invalid card", Assert.Throws<PXException>(() => g.Details.Cache.SetValueExt<CustomerPaymentMethodDetail.value>(Detail("TOKEN"), typed)).Message);
            Assert.Equal(gateway.ProfileGet(profile, ccpid.Split('~')[1]).token, Detail("TOKEN").Value);
            // Passes as long as the save inside Card throws nothing, with both gateway details
            // left null.
            Card(Customer(), method, center);
        }

        [Fact]
        public void CustomerPaymentMethods_TellTheHostedFormWhetherTheMethodIsAch()
        {
            Host.Features();
            string center = Host.CardConnectCenter(Key("K"));
            var g = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            g.CustomerPaymentMethod.Insert(new CustomerPaymentMethod { BAccountID = Customer(), PaymentMethodID = Method(ach: true, (center, true)), CCProcessingCenterID = center });
            // The action puts a bool into the context slot named VCPPaymentMethodID, which the
            // test then reads.
            g.Actions["createCCPaymentMethodHF"].Press();
            Assert.True(PXContext.GetSlot<bool>("VCPPaymentMethodID"));
            // The method is changed by direct assignment on the current row before pressing again.
            g.CustomerPaymentMethod.Current.PaymentMethodID = Method(false, (center, true));
            g.Actions["createCCPaymentMethodHF"].Press();
            Assert.False(PXContext.GetSlot<bool>("VCPPaymentMethodID"));
        }

        // G11
        [Fact]
        public void ZeroDecline_ZeroesADeclinedPaymentAndWhatItPays()
        {
            Host.Features(savedCardDesc: true);
            string center = Host.FenrerixCenter(Key("F"));
            string method = Method(false, (center, true));
            int customer = Customer();
            // The vault card is stored with an expiry other than the default; the test relies on
            // the capture with this card being declined.
            int card = Card(customer, method, center, profile: Vault("0120"));
            var setup = PXGraph.CreateInstance<ARPaymentEntry>();
            // The store may have no AR setup row yet, so one is inserted when Current is null.
            ARSetup ar = setup.arsetup.Current ?? (ARSetup)setup.Caches[typeof(ARSetup)].Insert(new ARSetup());
            // This setting is shared by every test using the store, so the finally block sets it
            // back off.
            ar.GetExtension<VCPARSetupExt>().UsrZeroDeclinePayment = true;
            setup.Caches[typeof(ARSetup)].Update(ar);
            setup.Actions.PressSave();
            try
            {
                var g = PXGraph.CreateInstance<ARPaymentEntry>();
                ARPayment doc = g.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = customer, CuryOrigDocAmt = 30m, OrigDocAmt = 30m });
                g.Document.Cache.SetValueExt<ARPayment.paymentMethodID>(doc, method);
                g.Document.Cache.SetValueExt<ARPayment.pMInstanceID>(doc, card);
                // A 30.00 application to an invoice key that is fresh, so its zeroed amount can be
                // checked below.
                g.Adjustments.Insert(new ARAdjust { AdjgDocType = doc.DocType, AdjgRefNbr = doc.RefNbr, AdjdDocType = "INV", AdjdRefNbr = Key("I"), CuryAdjgAmt = 30m });
                g.Actions.PressSave();
                // The declined capture surfaces as a PXException.
                Assert.Throws<PXException>(() => g.Actions["captureCCPayment"].Press());

                var read = PXGraph.CreateInstance<ARPaymentEntry>();
                // A new graph reads the payment from the store, so the checks see what was
                // persisted after the decline.
                read.Document.Current = ARPayment.PK.Find(read, doc.DocType, doc.RefNbr);
                // Both amounts are zeroed and the capture is marked failed.
                Assert.Equal((0m, 0m, true), (read.Document.Current.CuryOrigDocAmt, read.Document.Current.OrigDocAmt, read.Document.Current.IsCCCaptureFailed));
                // The single application is zeroed along with the payment.
                Assert.Equal(0m, read.Adjustments.Select().RowCast<ARAdjust>().Single().CuryAdjgAmt);
            }
            finally
            {
                ar.GetExtension<VCPARSetupExt>().UsrZeroDeclinePayment = false;
                setup.Caches[typeof(ARSetup)].Update(ar);
                setup.Actions.PressSave();
            }
        }

        // G12
        [Fact]
        public void FindToken_FindsTheCustomersCardByItsGatewayToken_UnlessItWasCollectedIncompletely()
        {
            Host.Features();
            string center = Host.CardConnectCenter(Key("K"));
            string method = Method(false, (center, true));
            int customer = Customer();
            // The matching card's CCPID has a part after the tilde.
            int card = Card(customer, method, center, profile: "P1~2", token: "9418594164541111");
            // This card's CCPID ends at the tilde, the incompletely collected case FindToken must
            // skip.
            Card(customer, method, center, profile: "P1~", token: "9418594164542222");
            Assert.Equal(card, VCPCustomerFunctions.FindToken("9418594164541111", center, method, customer)?.PMInstanceID);
            // The second card's token is stored but is not found, because its CCPID has nothing
            // after the tilde.
            Assert.Null(VCPCustomerFunctions.FindToken("9418594164542222", center, method, customer));
            // A customer who holds no card with this token gets null, so the search is limited to
            // the given customer.
            Assert.Null(VCPCustomerFunctions.FindToken("9418594164541111", center, method, Customer()));
        }
    }
}
