/*
 * Exercises card-present refunds in xUnit tests by driving the platform's screen graphs as a user
 * would. Static helpers build each test's records in a set order: a card payment method, a
 * customer, a processing center flagged for card present with its terminals refreshed, an optional
 * default terminal on the user profile, and then a saved refund. Each helper saves through its own
 * graph, so later helpers and the assertions read committed rows. Assertions reread stored rows
 * through fresh graphs. Field visibility and value lists are read only after RowSelected has been
 * raised. Gateway errors surface from PXLongOperation.WaitCompletion, where the tests catch them.
 */
using System;
using System.Linq;
using DalreLia.DAC.CardPresent;
using DalreLia.DACExt.CardPresent;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using DalreLia.GraphExt.CardPresent;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.AR.GraphExtensions;
using PX.Objects.CA;
using PX.Objects.SO;
using PX.Objects.SO.GraphExtensions.SOOrderEntryExt;
using PX.SM;
using Xunit;

namespace CSharpTests
{
    /// <summary>Card Present (C1-C8): refunds on a payment terminal and the terminals of a processing center.</summary>
    public class CardPresentTests
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so this constructor runs before each test.
        /// Tests that need another feature set call Host.Features again inside the test body.
        /// </summary>
        public CardPresentTests() { Host.Features(cardPresent: true); }

        /// <summary>A card payment method flagged "available for card present" on the Payment Methods screen.</summary>
        static string CardMethod(string id)
        {
            // The method is inserted as payment type CCD with processing required, so it can be
            // picked on a card refund. The card-present flag is then set on the extension of the
            // inserted row.
            var graph = PXGraph.CreateInstance<PaymentMethodMaint>();
            PaymentMethod method = graph.PaymentMethod.Insert(new PaymentMethod { PaymentMethodID = id, PaymentType = "CCD", ARIsProcessingRequired = true });
            method.GetExtension<VCPPaymentMethodCP>().UsrIsAvailForCardPresent = true;
            // Assigning the extension field straight on the object raises no cache events, and
            // Update is what marks the row as changed so that PressSave writes the flag.
            graph.PaymentMethod.Update(method);
            graph.Actions.PressSave();
            return id;
        }

        internal static int? Customer(string cd, bool doNotStoreCard = false)
        {
            var graph = PXGraph.CreateInstance<CustomerMaint>();
            Customer customer = graph.CurrentCustomer.Insert(new Customer { AcctCD = cd, AcctName = cd });
            // SetValueExt runs the field's events, unlike a direct assignment. The flag is set
            // before the save, so the customer is stored already flagged.
            if (doNotStoreCard) graph.CurrentCustomer.Cache.SetValueExt<VCPCustomerDNSCExt.usrDoNotStoreCreditCard>(customer, true);
            graph.Actions.PressSave();
            // The key is read only after PressSave, so it is the value the saved customer carries,
            // and the other helpers then look the customer up by it.
            return customer.BAccountID;
        }

        static CCProcessingCenterMaint CenterScreen(string id)
        {
            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            // If no center has this ID, Search returns no row and Current is left null, so every
            // caller that reads Current fails at once.
            graph.ProcessingCenter.Current = graph.ProcessingCenter.Search<CCProcessingCenter.processingCenterID>(id);
            return graph;
        }

        /// <summary>A setting of the center changed on the Processing Centers screen.</summary>
        static CCProcessingCenterMaint Detail(string center, string id, string value)
        {
            var screen = CenterScreen(center);
            // Single throws if the center has no detail with this ID, or more than one.
            CCProcessingCenterDetail detail = screen.Details.Select().RowCast<CCProcessingCenterDetail>().Single(d => d.DetailID == id);
            detail.Value = value;
            screen.Details.Update(detail);
            screen.Actions.PressSave();
            return screen;
        }

        /// <summary>The center flagged for card present, then "Refresh Terminals" pressed on the Processing Centers screen.</summary>
        static string CardPresentCenter(string id, bool sharing = false)
        {
            var graph = CenterScreen(id);
            // Terminal sharing is set together with the card-present flag, so one save stores
            // both. C3 passes sharing: true to put a center's terminals into other centers' lists.
            var ext = graph.ProcessingCenter.Current.GetExtension<VCPCCProcessingCenterCP>();
            ext.UsrIxdeVoCardPresent = true;
            ext.UsrTerminalSharing = sharing;
            graph.ProcessingCenter.Update(graph.ProcessingCenter.Current);
            graph.Actions.PressSave();
            // UpdateTerms is pressed only after the save, so the refresh runs on the stored,
            // flagged center. It starts a long operation, and WaitCompletion blocks until that
            // operation ends, rethrowing its error, as the wrong-key test in C4 expects.
            graph.Actions["UpdateTerms"].Press();
            PXLongOperation.WaitCompletion(graph);
            return id;
        }

        /// <summary>
        /// Renders each terminal of the center as Hsn|Name|MerchantId and sorts the strings, so
        /// tests can compare whole lists whatever order the query returns. For example, a terminal
        /// HSN-0001 named HSN-0001 with merchant 800000000001 becomes
        /// "HSN-0001|HSN-0001|800000000001".
        /// </summary>
        static string[] Terminals(string center) => PXSelect<VCPBoltTerminal, Where<VCPBoltTerminal.processingCenterID, Equal<Required<VCPBoltTerminal.processingCenterID>>>>
            .Select(CenterScreen(center), center).RowCast<VCPBoltTerminal>().Select(t => t.Hsn + "|" + t.Name + "|" + t.MerchantId).OrderBy(t => t).ToArray();

        /// <summary>The user's default terminal of a center, saved on the User Profile screen.</summary>
        static VCPDefaultBoltTerminal DefaultTerminal(string center, string hsn, Guid? user = null)
        {
            var graph = PXGraph.CreateInstance<MyProfileMaint>();
            // When a user is passed, the row is saved for that user instead of the current one. C6
            // uses this to store another user's default, which must not be picked.
            if (user != null) graph.Accessinfo.UserID = user;
            var terms = graph.GetExtension<VCPMyProfileMaintExt>().Terms;
            // The center is set when the row is inserted, and the terminal is set later by Update.
            // The HSN is therefore chosen on a row that already has its center, and C4 shows that
            // the allowed HSN values follow that center's terminals.
            VCPDefaultBoltTerminal row = terms.Insert(new VCPDefaultBoltTerminal { CCProcessingCenter = center });
            row.Hsn = hsn;
            terms.Update(row);
            graph.Actions.PressSave();
            return row;
        }

        /// <summary>A saved refund on the Payments screen; the terminal, if any, chosen after saving.</summary>
        static ARPaymentEntry Refund(string center, string method, decimal amount, string terminal, int? customer = null, string docType = ARDocType.Refund)
        {
            var graph = PXGraph.CreateInstance<ARPaymentEntry>();
            // Without a customer argument, a fresh one is created with a code such as
            // "CP3f2a9c1b": "CP" plus the first 8 hex digits of a new Guid. Each refund thus gets
            // its own customer.
            ARPayment doc = graph.Document.Insert(new ARPayment { DocType = docType, CustomerID = customer ?? Customer("CP" + Guid.NewGuid().ToString("N").Substring(0, 8)) });
            doc.PaymentMethodID = method;
            doc.ProcessingCenterID = center;
            // The currency amount and the base amount are given the same value, so amount checks
            // see the same figure in both.
            doc.CuryOrigDocAmt = doc.OrigDocAmt = amount;
            doc.CashAccountID = 10;
            graph.Document.Update(doc);
            graph.Actions.PressSave();
            // The terminal is set after PressSave and is not saved by this helper. A null terminal
            // leaves the value the refund defaults to, which C2 and C6 check.
            if (terminal != null) graph.Document.Cache.SetValueExt<VCPARPaymentCP.usrSelectedTerminal>(graph.Document.Current, terminal);
            return graph;
        }

        static void PressRefund(ARPaymentEntry graph) => graph.GetExtension<ARPaymentEntryPaymentTransaction>().creditCCPayment.Press();

        /// <summary>
        /// Reads the document again by its primary key in a new graph, so assertions see what was
        /// saved, not what the test graph still holds in its cache.
        /// </summary>
        static ARPayment Stored(ARPayment doc) => ARPayment.PK.Find(PXGraph.CreateInstance<ARPaymentEntry>(), doc.DocType, doc.RefNbr);

        /// <summary>
        /// The result set converts to its first row, or to null when the reference number has no
        /// processing transaction. The failure tests rely on that null.
        /// </summary>
        static CCProcTran Tran(ARPayment doc) => PXSelect<CCProcTran, Where<CCProcTran.refNbr, Equal<Required<CCProcTran.refNbr>>>>.Select(PXGraph.CreateInstance<ARPaymentEntry>(), doc.RefNbr);

        static PXFieldState TerminalState(ARPaymentEntry graph)
        {
            // Visibility and the allowed values are set by RowSelected handlers, so the event is
            // raised first. Without it, GetStateExt would return a state those handlers had not
            // yet touched.
            graph.Document.Cache.RaiseRowSelected(graph.Document.Current);
            return graph.Document.Cache.GetStateExt<VCPARPaymentCP.usrSelectedTerminal>(graph.Document.Current);
        }

        // C1
        [Theory]
        [InlineData("CPBOLT1", "HSN-0001", ARDocType.Refund)]
        [InlineData("CPFX1", "term-1", ARDocType.Refund)]
        [InlineData("CPBOLT3", "HSN-0001", ARDocType.CashReturn)]
        [InlineData("CPFX3", "term-1", ARDocType.CashReturn)]
        public void ARefundOnATerminalIsRecordedAndReleased(string center, string terminal, string docType)
        {
            // A terminal starting with "HSN" selects a CardConnect center, and any other terminal
            // selects a Fenrerix center. For example, ("CPBOLT1", "HSN-0001") flags the
            // CardConnect center CPBOLT1 for card present.
            CardPresentCenter(terminal.StartsWith("HSN") ? Host.CardConnectCenter(center) : Host.FenrerixCenter(center));
            var graph = Refund(center, CardMethod("M" + center), 12.50m, terminal, docType: docType);
            ARPayment doc = graph.Document.Current;
            PressRefund(graph);
            PXLongOperation.WaitCompletion(graph);

            ARPayment stored = Stored(doc);
            Assert.True(stored.IsCCRefunded);
            Assert.True(stored.Released);
            // After the refund, the stored terminal is back to "xxx", the value C3 labels "Not
            // Selected".
            Assert.Equal("xxx", stored.GetExtension<VCPARPaymentCP>().UsrSelectedTerminal);
            CCProcTran tran = Tran(doc);
            // The three fields are compared as one tuple, so a failure shows all three. The
            // gateway's transaction number must match the payment's external reference number.
            Assert.Equal(("APR", "CDT", stored.ExtRefNbr), (tran.TranStatus, tran.TranType, tran.PCTranNumber));
        }

        /// <summary>
        /// A declined card makes WaitCompletion throw with the gateway's decline text. The payment
        /// stays neither refunded nor released, and the decline is still recorded. NotEqual(true,
        /// …) passes for both false and null.
        /// </summary>
        [Theory]
        [InlineData("CPBOLT2", "HSN-0002", "Invalid card")]
        [InlineData("CPFX2", "term-2", "Declined: the card number is not valid.")]
        public void ADeclinedCardOnATerminalIsRecordedAsDeclined(string center, string terminal, string decline)
        {
            CardPresentCenter(terminal.StartsWith("HSN") ? Host.CardConnectCenter(center) : Host.FenrerixCenter(center));
            var graph = Refund(center, CardMethod("M" + center), 7m, terminal);
            ARPayment doc = graph.Document.Current;
            PressRefund(graph);
            Assert.Equal(decline, Assert.ThrowsAny<PXException>(() => PXLongOperation.WaitCompletion(graph)).Message);

            ARPayment stored = Stored(doc);
            Assert.NotEqual(true, stored.IsCCRefunded);
            Assert.NotEqual(true, stored.Released);
            Assert.Equal("DEC", Tran(doc).TranStatus);
            ExternalTransaction external = PXSelect<ExternalTransaction, Where<ExternalTransaction.refNbr, Equal<Required<ExternalTransaction.refNbr>>>>.Select(graph, doc.RefNbr);
            // The external transaction is also written for the decline, with status CDF, and it is
            // not active.
            Assert.Equal(("CDF", false), (external.ProcStatus, external.Active));
        }

        /// <summary>
        /// A null apiKey keeps the center's details as they are. For CPFX5 only the UserApiKey
        /// detail is replaced. In every case the refund fails and no processing transaction is
        /// written.
        /// </summary>
        [Theory]
        [InlineData("CPBOLT4", "HSN-0009", null)]
        [InlineData("CPFX4", "term-9", null)]
        [InlineData("CPFX5", "term-1", "wrong-key")]
        public void ARefundOnAnUnknownTerminalOrWithAWrongKeyFailsWithItsError(string center, string terminal, string apiKey)
        {
            CardPresentCenter(terminal.StartsWith("HSN") ? Host.CardConnectCenter(center) : Host.FenrerixCenter(center));
            if (apiKey != null) Detail(center, "UserApiKey", apiKey);
            var graph = Refund(center, CardMethod("M" + center), 5m, terminal);
            PressRefund(graph);
            Assert.ThrowsAny<PXException>(() => PXLongOperation.WaitCompletion(graph));
            Assert.Null(Tran(graph.Document.Current));
        }

        [Fact]
        public void ARefundWithoutAmountSavingOrCardIsRefused()
        {
            // Three refusals are checked in turn, and each is raised synchronously by pressing the
            // action, before any long operation starts.
            string center = CardPresentCenter(Host.CardConnectCenter("CPERR1"));
            string method = CardMethod("CPCARDE1");

            var graph = PXGraph.CreateInstance<ARPaymentEntry>();
            // This document is inserted but never saved, which is the case the first message
            // refuses.
            graph.Document.Insert(new ARPayment { DocType = ARDocType.Refund, CustomerID = Customer("CPERR1"), PaymentMethodID = method, ProcessingCenterID = center, CuryOrigDocAmt = 5m });
            Assert.Equal("Please save order before processing.", Assert.Throws<PXException>(() => PressRefund(graph)).Message);

            // Zero amount: the refund is saved and has a terminal, so only the amount check can
            // refuse it.
            graph = Refund(center, method, 0m, "HSN-0001");
            Assert.Equal("Credit Card transaction amount must be greater than $0.00", Assert.Throws<PXException>(() => PressRefund(graph)).Message);

            // A customer whose cards are not stored has no card: a refund without a terminal has nothing to refund to.
            Host.Features(cardPresent: true, doNotStoreCard: true);
            graph = Refund(center, method, 5m, "HSN-0001", Customer("CPERR1B", doNotStoreCard: true));
            // Setting "xxx" removes the terminal chosen by the helper. The customer has no stored
            // card either, so the refund has nothing to refund to and writes no transaction.
            graph.Document.Cache.SetValueExt<VCPARPaymentCP.usrSelectedTerminal>(graph.Document.Current, "xxx");
            Assert.Equal("Select Existing or Create New Card", Assert.Throws<PXException>(() => PressRefund(graph)).Message);
            Assert.Null(Tran(graph.Document.Current));
        }

        // C2
        [Fact]
        public void ChoosingATerminalHidesTheCardAndANewCenterClearsIt()
        {
            // The refund starts without a terminal ("xxx") and with the card field visible.
            // Choosing a terminal hides the card field and marks the document as a card payment
            // that is not a refund of an earlier card transaction. Switching to another center
            // resets the terminal and shows the card field again.
            string center = CardPresentCenter(Host.CardConnectCenter("CPFLD1"));
            var graph = Refund(center, CardMethod("CPCARDF1"), 5m, null);
            ARPayment doc = graph.Document.Current;
            PXCache cache = graph.Document.Cache;
            Assert.Equal("xxx", TerminalState(graph).Value);
            Assert.True(cache.GetStateExt<ARPayment.pMInstanceID>(doc).Visible);

            cache.SetValueExt<VCPARPaymentCP.usrSelectedTerminal>(doc, "HSN-0001");
            Assert.True(TerminalState(graph).Visible);
            Assert.False(cache.GetStateExt<ARPayment.pMInstanceID>(doc).Visible);
            Assert.True(doc.IsCCPayment);
            Assert.False(doc.CCTransactionRefund);

            cache.SetValueExt<ARPayment.processingCenterID>(doc, CardPresentCenter(Host.CardConnectCenter("CPFLD2")));
            Assert.Equal("xxx", TerminalState(graph).Value);
            Assert.True(cache.GetStateExt<ARPayment.pMInstanceID>(doc).Visible);
        }

        // C3
        [Fact]
        public void TheTerminalListHoldsTheCentersTerminalsAndThoseOfSharingCenters()
        {
            // The Fenrerix center has no sharing, so its list holds only its own terminals after
            // "xxx". CPLST2 and CPLST3 are both CardConnect centers with sharing, so CPLST3's list
            // repeats HSN-0001, once for itself and once for CPLST2, and leaves out the Fenrerix
            // terminals.
            string fenrerix = CardPresentCenter(Host.FenrerixCenter("CPLST1"));
            string shared = CardPresentCenter(Host.CardConnectCenter("CPLST2"), sharing: true);
            string own = CardPresentCenter(Host.CardConnectCenter("CPLST3"), sharing: true);
            string method = CardMethod("CPCARDL1");

            PXFieldState state = TerminalState(Refund(fenrerix, method, 5m, null));
            Assert.Equal(new[] { "xxx", "term-1", "term-2" }, state.AllowedValues);
            Assert.Equal(new[] { "Not Selected", "Front Counter", "Back Office" }, state.AllowedLabels);

            state = TerminalState(Refund(own, method, 5m, null));
            Assert.Equal("xxx", state.AllowedValues.Single(v => v == "xxx"));
            Assert.True(state.AllowedValues.Count(v => v == "HSN-0001") >= 2);
            Assert.DoesNotContain("term-1", state.AllowedValues);
            // Values and labels are parallel arrays, so even with repeated HSNs every value still
            // needs its own label.
            Assert.Equal(state.AllowedValues.Length, state.AllowedLabels.Length);
        }

        // C4
        [Fact]
        public void RefreshTerminalsBringsTheGatewaysTerminalsAndDropsTheOthers()
        {
            // The center is flagged but never refreshed, and a terminal HSN-GONE is inserted by
            // hand and made the user's default. This sets up a stale terminal that the later
            // refresh must remove.
            string center = Host.CardConnectCenter("CPREF1");
            var screen = CenterScreen(center);
            screen.ProcessingCenter.Current.GetExtension<VCPCCProcessingCenterCP>().UsrIxdeVoCardPresent = true;
            screen.ProcessingCenter.Update(screen.ProcessingCenter.Current);
            screen.GetExtension<VCPCCProcessingCenterMaintCP>().Terms.Insert(new VCPBoltTerminal { ProcessingCenterID = center, Hsn = "HSN-GONE", Name = "Old" });
            screen.Actions.PressSave();
            var profile = DefaultTerminal(center, "HSN-GONE");
            // A separate profile graph supplies the cache that evaluates the saved profile row.
            // Its HSN list is read again after the refresh to show that it follows the center's
            // current terminals.
            PXCache cache = PXGraph.CreateInstance<MyProfileMaint>().Caches[typeof(VCPDefaultBoltTerminal)];
            cache.RaiseRowSelected(profile);
            Assert.Equal(new[] { "xxx", "HSN-GONE" }, cache.GetStateExt<VCPDefaultBoltTerminal.hsn>(profile).AllowedValues);

            // The refresh replaces the center's terminals with the gateway's two terminals, so
            // HSN-GONE drops out both from the table and from the profile's list.
            CardPresentCenter(center);
            Assert.Equal(new[] { "HSN-0001|HSN-0001|800000000001", "HSN-0002|HSN-0002|800000000001" }, Terminals(center));
            cache.RaiseRowSelected(profile);
            Assert.Equal(new[] { "xxx", "HSN-0001", "HSN-0002" }, cache.GetStateExt<VCPDefaultBoltTerminal.hsn>(profile).AllowedValues);

            string fenrerix = CardPresentCenter(Host.FenrerixCenter("CPREF2"));
            // Fenrerix terminals come back with their display names, and with loc-1 in the
            // merchant position.
            Assert.Equal(new[] { "term-1|Front Counter|loc-1", "term-2|Back Office|loc-1" }, Terminals(fenrerix));
        }

        [Fact]
        public void RefreshTerminalsWithAWrongBoltKeyFailsAndKeepsTheTerminals()
        {
            // Starting from a refreshed center with two terminals, a wrong AuthKey makes the
            // refresh fail with an HTTP 401 WebException, and the two terminals are kept.
            string center = CardPresentCenter(Host.CardConnectCenter("CPREF3"));
            var screen = Detail(center, "AuthKey", "wrong-key");
            screen.Actions["UpdateTerms"].Press();
            Assert.Contains("401", Assert.Throws<System.Net.WebException>(() => PXLongOperation.WaitCompletion(screen)).Message);
            Assert.Equal(2, Terminals(center).Length);
        }

        // C5
        [Fact]
        public void CardPresentOptionsShowForTheProjectsPluginsAndGetTheirDefaults()
        {
            // The center is created while card present is off. The test asserts that
            // UsrConfirmAmount is still null, then that the options are filled in once the center
            // is flagged and saved with the feature on.
            Host.Features(cardPresent: false);
            string center = Host.CardConnectCenter("CPOPT1");
            Host.Features(cardPresent: true);

            var screen = CenterScreen(center);
            CCProcessingCenter row = screen.ProcessingCenter.Current;
            var ext = row.GetExtension<VCPCCProcessingCenterCP>();
            Assert.Null(ext.UsrConfirmAmount);
            screen.ProcessingCenter.Cache.RaiseRowSelected(row);
            Assert.True(screen.ProcessingCenter.Cache.GetStateExt<VCPCCProcessingCenterCP.usrIxdeVoCardPresent>(row).Visible);
            Assert.True(screen.ProcessingCenter.Cache.GetStateExt<VCPCCProcessingCenterCP.usrTerminalSharing>(row).Visible);
            Assert.True(screen.Actions["UpdateTerms"].GetVisible());
            ext.UsrIxdeVoCardPresent = true;
            screen.ProcessingCenter.Update(row);
            screen.Actions.PressSave();

            ext = CenterScreen(center).ProcessingCenter.Current.GetExtension<VCPCCProcessingCenterCP>();
            // These values are read back from a fresh graph after the save, so they are the stored
            // option values.
            Assert.Equal((true, "credit", false, true, true, false, false),
                (ext.UsrConfirmAmount, ext.UsrAid, ext.UsrBeep, ext.UsrIncludeAmountDisplay, ext.UsrIncludeAVS, ext.UsrIncludePIN, ext.UsrIncludeSig));

            screen = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            // A center of another processing type gets neither the card-present options nor the
            // UpdateTerms action.
            row = screen.ProcessingCenter.Insert(new CCProcessingCenter { ProcessingCenterID = "CPOPT2", ProcessingTypeName = "Other.Gateway.Plugin" });
            screen.ProcessingCenter.Cache.RaiseRowSelected(row);
            Assert.False(screen.ProcessingCenter.Cache.GetStateExt<VCPCCProcessingCenterCP.usrIxdeVoCardPresent>(row).Visible);
            Assert.False(screen.Actions["UpdateTerms"].GetVisible());
        }

        // C6
        [Fact]
        public void TheUsersDefaultTerminalIsKeptOnTheProfileAndOfferedOnARefund()
        {
            // A default is first saved for a random other user, then the current user saves
            // HSN-0002. The profile must show only the current user's row, and a new refund must
            // default to HSN-0002, not HSN-0001.
            string center = CardPresentCenter(Host.CardConnectCenter("CPDEF1"));
            DefaultTerminal(center, "HSN-0001", Guid.NewGuid());
            VCPDefaultBoltTerminal mine = DefaultTerminal(center, "HSN-0002");

            var profile = PXGraph.CreateInstance<MyProfileMaint>();
            Assert.Equal(profile.Accessinfo.UserID, mine.UserID);
            Assert.Equal("HSN-0002", profile.GetExtension<VCPMyProfileMaintExt>().Terms.Select().RowCast<VCPDefaultBoltTerminal>().Single(t => t.CCProcessingCenter == center).Hsn);

            var graph = Refund(center, CardMethod("CPCARDD1"), 5m, null);
            Assert.Equal("HSN-0002", TerminalState(graph).Value);
            graph.Document.Cache.RaiseRowSelected(graph.Document.Current);
            // Because the refund already has a terminal, its card field is hidden without any
            // choice by the user.
            Assert.False(graph.Document.Cache.GetStateExt<ARPayment.pMInstanceID>(graph.Document.Current).Visible);
        }

        // C7
        [Fact]
        public void PaymentMethodsShowTheCardPresentFlag()
        {
            var graph = PXGraph.CreateInstance<PaymentMethodMaint>();
            PaymentMethod method = graph.PaymentMethod.Insert(new PaymentMethod { PaymentMethodID = "CPCARDP1", PaymentType = "CCD" });
            // The flag stays hidden until RowSelected runs. After that it is visible, and once set
            // and saved it reads back as true from a new graph.
            Assert.False(graph.PaymentMethod.Cache.GetStateExt<VCPPaymentMethodCP.usrIsAvailForCardPresent>(method).Visible);
            graph.PaymentMethod.Cache.RaiseRowSelected(method);
            Assert.True(graph.PaymentMethod.Cache.GetStateExt<VCPPaymentMethodCP.usrIsAvailForCardPresent>(method).Visible);
            graph.PaymentMethod.Cache.SetValueExt<VCPPaymentMethodCP.usrIsAvailForCardPresent>(method, true);
            graph.Actions.PressSave();
            Assert.True(PaymentMethod.PK.Find(PXGraph.CreateInstance<PaymentMethodMaint>(), "CPCARDP1").GetExtension<VCPPaymentMethodCP>().UsrIsAvailForCardPresent);
        }

        // C8
        [Fact]
        public void ARefundFromASalesOrderGoesToTheUsersDefaultTerminal()
        {
            // The refund is created from the sales order's quick-payment dialog, so the terminal
            // default must come from the user's profile through that dialog and carry over to the
            // refund it creates.
            string center = CardPresentCenter(Host.CardConnectCenter("CPSO1"));
            string method = CardMethod("CPCARDS1");
            DefaultTerminal(center, "HSN-0001");

            var graph = PXGraph.CreateInstance<SOOrderEntry>();
            SOOrder order = graph.Document.Insert(new SOOrder { OrderType = "SO", CustomerID = Customer("CPSO1"), PaymentMethodID = method, CuryUnpaidBalance = 9m });
            graph.Actions.PressSave();
            var dialog = graph.GetExtension<CreatePaymentExt>();
            SOQuickPayment payment = dialog.QuickPayment.Insert(new SOQuickPayment { IsRefund = true });
            dialog.QuickPayment.Cache.SetValueExt<SOQuickPayment.cashAccountID>(payment, 10);
            dialog.QuickPayment.Cache.SetValueExt<SOQuickPayment.processingCenterID>(payment, center);
            // Setting the center fills in the user's default terminal, and RowSelected is raised
            // so the terminal field shows.
            dialog.QuickPayment.Cache.RaiseRowSelected(payment);
            PXFieldState terminal = dialog.QuickPayment.Cache.GetStateExt<VCPSOQuickPaymentCP.usrSelectedTerminal>(payment);
            Assert.Equal(("HSN-0001", true), (terminal.Value, terminal.Visible));

            // Pressing the action opens the new refund by throwing PXPopupRedirectException. The
            // refund's graph is taken from the exception.
            var refund = (ARPaymentEntry)Assert.Throws<PXPopupRedirectException>(() => dialog.createPaymentRefund.Press()).Graph;
            ARPayment doc = Stored(refund.Document.Current);
            Assert.Equal((ARDocType.Refund, center, "HSN-0001", 10), (doc.DocType, doc.ProcessingCenterID, doc.GetExtension<VCPARPaymentCP>().UsrSelectedTerminal, doc.CashAccountID));
            // PMInstanceID > 0 is false when the value is null and when it is not positive, so
            // this passes whenever no stored card is set.
            Assert.NotEqual(true, doc.PMInstanceID > 0);
        }
    }
}
