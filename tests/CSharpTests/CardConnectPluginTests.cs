/*
 * Runs the gateway plug-in through the host's processor interfaces against a local gateway
 * replacement, then checks each outcome by reading the replacement back through the gateway
 * client. A static initializer registers a merchant, a credit-card payment method and a shared
 * processing center once for the class. Helpers then build data in a fixed order: a customer, a
 * gateway customer profile and card, and a Customer Payment Methods row whose CCPID detail holds
 * "profile~account". Transactions, hosted forms and lookups use that row. Some tests switch host
 * features or context slots and always restore them in finally blocks, because that state is
 * shared with the other tests.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Web;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using Newtonsoft.Json;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Common;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.AR.CCPaymentProcessing;
using PX.Objects.AR.GraphExtensions;
using PX.Objects.CA;
using PX.Objects.CR;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The CardConnect plug-in (PC) as the host runs it, against the gateway replacement. The center CCPC has a
    /// merchant of its own (the plug-in finds its center by merchant id), configured on the replacement here.
    /// </summary>
    public class CardConnectPluginTests
    {
        /// <summary>
        /// Shared by the setup, the helpers and the assertions: the center is configured with this
        /// merchant and these credentials, and every saved card uses this payment method and card
        /// number.
        /// </summary>
        const string Merchant = "800000000002", User = "ccuser", Password = "ccpass", Method = "CCPCVISA", Visa = "4111111111111111";
        /// <summary>
        /// Every stored card expires at this date, which the gateway shows as MMYY "1229"; several
        /// assertions compare against that string.
        /// </summary>
        static readonly DateTime Expiry = new DateTime(2029, 12, 1);
        /// <summary>
        /// Runs once, when the type is first initialized and before any test reads Center, so every
        /// test that uses Center shares one center and merchant.
        /// </summary>
        static readonly string Center = Setup();

        static string Setup()
        {
            // Called with no arguments it sets the default features; tests that switch a feature
            // on call it the same way in finally to return to this state.
            Host.Features();
            _ = Host.Gateway; // started first: a start resets the replacement's settings
            // The lock serializes edits to the replacement's shared settings, and the Any check
            // keeps a second run from adding the merchant twice.
            lock (Gateways.Server.Settings)
                if (!Gateways.Server.Settings.Merchants.Any(m => m.MerchId == Merchant))
                    Gateways.Server.Settings.Merchants.Add(new Gateways.Merchant { MerchId = Merchant, User = User, Password = Password });
            // Saves the payment method before the center exists, so later Customer Payment Methods
            // rows and payments can refer to it.
            var methods = PXGraph.CreateInstance<PaymentMethodMaint>();
            methods.PaymentMethod.Insert(new PaymentMethod { PaymentMethodID = Method, PaymentType = PaymentMethodType.CreditCard, Descr = "Visa" });
            methods.Actions.PressSave();
            // The center is created with this merchant id and user name, and the password is
            // passed separately; the plug-in finds the center by that merchant id.
            return Host.CardConnectCenter("CCPC", Password, ("MerchantId", Merchant), ("UserName", User));
        }

        /// <summary>What the replacement holds, read through the CardConnect client.</summary>
        static CardConnect Gateway(string merchant = Merchant, string user = User, string password = Password)
            => new CardConnect(Host.Gateway + "/cardconnect/rest") { MerchantId = merchant, UserName = user, Password = password };

        /// <summary>
        /// Carries the ids from each step to the next: the customer, the gateway profile and
        /// account, the combined PaymentProfileID and the local PMInstanceID.
        /// </summary>
        class Card
        {
            public Customer Customer;
            public string Profile, Account, PaymentProfileID;
            public int? PMInstanceID;
        }

        /// <summary>A customer with a bill-to contact and address, as saved on the Customers screen.</summary>
        static Customer NewCustomer(string cd, bool doNotStoreCard = false)
        {
            // The contact and the address are inserted and saved before the customer, so the
            // customer refers to their stored ContactID and AddressID.
            var graph = PXGraph.CreateInstance<CustomerMaint>();
            var contact = (Contact)graph.Caches[typeof(Contact)].Insert(new Contact { DisplayName = "Pat Sample", EMail = "pat@example.com" });
            var address = (Address)graph.Caches[typeof(Address)].Insert(new Address { AddressLine1 = "1 Main St", City = "Springfield", State = "IL", PostalCode = "62701", CountryID = "US" });
            graph.Actions.PressSave();
            // The account name is "Pat Sample " plus the code, for example "Pat Sample CCP3"; the
            // profile test checks that the gateway name starts with it.
            var customer = graph.CurrentCustomer.Insert(new Customer { AcctCD = cd, AcctName = "Pat Sample " + cd, DefContactID = contact.ContactID, DefBillAddressID = address.AddressID });
            // The do-not-store flag is set on the customer's extension before the second save, so
            // it is saved with the customer.
            if (doNotStoreCard)
                customer.GetExtension<DalreLia.DACExt.IxdeVoDoNotStoreCard.VCPCustomerDNSCExt>().UsrDoNotStoreCreditCard = true;
            // The customer is returned as inserted; its BAccountID is what payments and
            // payment-method rows point at.
            graph.Actions.PressSave();
            return customer;
        }

        /// <summary>A card kept at the gateway by the plug-in and saved on Customer Payment Methods.</summary>
        static Card CardOnFile(string cd, bool doNotStoreCard = false)
        {
            var card = new Card { Customer = NewCustomer(cd, doNotStoreCard) };
            // The profile is created at the gateway first, and the card is then added under it;
            // Saved needs both ids.
            var profiles = Host.Processor<ICCProfileProcessor>(Center);
            card.Profile = profiles.CreateCustomerProfile(new CustomerData { CustomerCD = cd, CustomerName = card.Customer.AcctName, Email = "pat@example.com" });
            // The card's address carries its own e-mail, separate from the customer's; the manage
            // form test expects this one back.
            card.Account = profiles.CreatePaymentProfile(card.Profile, new CreditCardData { CardNumber = Visa, CardExpirationDate = Expiry, AddressData = new AddressData { PostalCode = "62701", Email = "alex@example.com" } });
            return Saved(card, Method);
        }

        /// <summary>The card's gateway account saved on Customer Payment Methods under the payment method given.</summary>
        static Card Saved(Card card, string method)
        {
            // Joins the ids with "~", for example profile "P" and account "2" give "P~2"; this is
            // the same form the plug-in returns from GetPaymentProfile.
            card.PaymentProfileID = card.Profile + "~" + card.Account;
            var maint = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            // The new row is made Current, so the Details view selects the detail rows generated
            // for this payment method.
            var cpm = maint.CustomerPaymentMethod.Current = maint.CustomerPaymentMethod.Insert(new CustomerPaymentMethod
            {
                BAccountID = card.Customer.BAccountID, PaymentMethodID = method, CCProcessingCenterID = Center, CustomerCCPID = card.Profile, ExpirationDate = Expiry, Descr = "VISA ****1111",
            });
            // First throws if the payment method produced no CCPID detail, so the helper fails
            // early rather than saving a card without a gateway id.
            var ccpid = maint.Details.Select().RowCast<CustomerPaymentMethodDetail>().First(d => d.DetailID == "CCPID");
            ccpid.Value = card.PaymentProfileID;
            // The detail is written back through Update; a change made only to the object in
            // memory would not reach the cache before the save.
            maint.Details.Update(ccpid);
            maint.Actions.PressSave();
            // Read after the save so that the stored PMInstanceID is used; the lookup test
            // compares a payment's PMInstanceID with it.
            card.PMInstanceID = cpm.PMInstanceID;
            return card;
        }

        /// <summary>One transaction as the Payments screen sends it; the host passes the card's expiry when it has one.</summary>
        static ProcessingInput Input(CCTranType type, decimal amount, Card card, string origTranID = null, bool expiry = true)
            => new ProcessingInput
            {
                TranType = type, Amount = amount, CuryID = "USD", TranUID = Guid.NewGuid(), OrigTranID = origTranID,
                CardData = new CreditCardData { PaymentProfileID = card.PaymentProfileID, CardExpirationDate = expiry ? Expiry : (DateTime?)null },
                CustomerData = new CustomerData { CustomerProfileID = card.Profile, CustomerCD = card.Customer?.AcctCD, CustomerName = card.Customer?.AcctName, Email = "pat@example.com" },
                DocumentData = new DocumentData { DocType = "PMT", DocRefNbr = "000001", DocumentDetails = new List<DocumentDetailData>() },
            };

        /// <summary>A payment of the card's customer, opened in the center's hosted payment form on the Payments screen.</summary>
        static (HostedFormData Form, ARPayment Payment) PayWithForm(Card card, decimal amount)
        {
            // Setting Current to the inserted payment makes the hosted-form action work on this
            // document.
            var payments = PXGraph.CreateInstance<ARPaymentEntry>();
            payments.Document.Current = payments.Document.Insert(new ARPayment
            {
                DocType = ARDocType.Payment, CustomerID = card.Customer.BAccountID, PaymentMethodID = Method, ProcessingCenterID = Center, CuryOrigDocAmt = amount,
            });
            var transactions = payments.GetExtension<ARPaymentEntryPaymentTransaction>();
            // The hosted-form action reads the connector page address from this slot, and finally
            // clears it so later tests do not see it.
            PXContext.SetSlot<string>("GetPaymentConnectorUrl", "http://127.0.0.1:8090/Frames/PaymentConnector.html"); // the host's connector page
            try { transactions.payCCPaymentHF.Press(); }
            finally { PXContext.SetSlot<string>("GetPaymentConnectorUrl", null); }
            // The action leaves the built form on the extension's PaymentForm, which is returned
            // with the payment as it stands after the press.
            return (transactions.PaymentForm, payments.Document.Current);
        }

        /// <summary>What the token page does for a payment form: the typed card into the form's profile, then charged with the TranUID as order id.</summary>
        static CardConnectResponse PageCharge(HostedFormData form)
        {
            // Stores the typed card under the profile named in the form with expiry "1229", so the
            // charge below can use the resulting profile/account pair.
            var saved = Gateway().Profile(form.Parameters["profile"], "", new Dictionary<string, string> { ["account"] = Visa, ["expiry"] = "1229" });
            // The form's amount is parsed and rewritten with invariant culture, so "12.50" stays
            // "12.50" and "5" becomes "5.00"; the TranUID sent as order id lets the plug-in match
            // the charge to the form's transaction.
            return Gateway().Authorize("", "1229", decimal.Parse(form.Parameters["Amount"], CultureInfo.InvariantCulture).ToString("0.00", CultureInfo.InvariantCulture), "USD",
                new Dictionary<string, string> { ["profile"] = saved.profileid + "/" + saved.acctid, ["orderid"] = form.Parameters["TranUID"], ["capture"] = "Y" });
        }

        /// <summary>
        /// A center built with a wrong password must fail TestCredentials with the plug-in's own
        /// message, while the good center passes without throwing.
        /// </summary>
        [Fact]
        public void TestCredentialsPassForTheMerchantAndFailForABadPassword()
        {
            string good = Host.CardConnectCenter("CCGOOD");
            string bad = Host.CardConnectCenter("CCBAD", "wrong");
            // A center created without a Verify value stores it as "False".
            Assert.Contains(Host.Settings(good), s => s.DetailID == "Verify" && s.Value == "False");
            // An empty string is the plug-in's answer for a valid setting.
            Assert.Equal("", Host.Plugin(good).ValidateSettings(new SettingsValue { DetailID = "CardConURL", Value = Host.Gateway }));
            Host.Plugin(good).TestCredentials(Host.Settings(good));
            Assert.Equal(IxdeVo.CCProcessing.V2.Messages.TestCredsFailed, Assert.Throws<PXException>(() => Host.Plugin(bad).TestCredentials(Host.Settings(bad))).Message);
            // Refused, the gateway gives no card: none is read.
            var none = Host.Processor<ICCProfileProcessor>(bad).GetPaymentProfile("1", "1~1");
            // After a refusal the profile part "1" is kept with an empty account, the number
            // becomes "0000" and there is no expiry.
            Assert.Equal(("1~", "0000", (DateTime?)null), (none.PaymentProfileID, none.CardNumber, none.CardExpirationDate));
        }

        /// <summary>
        /// One authorization follows the gateway's settlement states: Authorized, then Queued for
        /// Capture at the captured 8.00, then Voided.
        /// </summary>
        [Fact]
        public void AuthorizationIsCapturedOrVoidedAtTheGateway()
        {
            var card = CardOnFile("CCP2A");
            var processor = Host.Processor<ICCTransactionProcessor>(Center);
            var status = Host.Processor<ICCTranStatusGetter>(Center);

            // A card saved without an expiry: the plug-in reads it from the gateway profile.
            var auth = processor.DoTransaction(Input(CCTranType.AuthorizeOnly, 10m, card, expiry: false));
            // The expiry is left out on purpose, so approval shows the plug-in read it from the
            // gateway profile.
            Assert.Equal(CCTranStatus.Approved, status.GetTranStatus(auth));
            Assert.Equal("Authorized", Gateway().Inquire(auth.TransactionNumber).setlstat);

            // Capturing 8 of an authorized 10 leaves the gateway amount at "8.00", which the next
            // assertion checks.
            var capture = processor.DoTransaction(Input(CCTranType.PriorAuthorizedCapture, 8m, card, auth.TransactionNumber));
            Assert.Equal("A", capture.ResponseCode);
            var captured = Gateway().Inquire(auth.TransactionNumber);
            Assert.Equal(("Queued for Capture", "8.00"), (captured.setlstat, captured.amount));

            var voided = processor.DoTransaction(Input(CCTranType.Void, 8m, card, auth.TransactionNumber));
            Assert.Equal(CCTranStatus.Approved, status.GetTranStatus(voided));
            Assert.Equal("Voided", Gateway().Inquire(auth.TransactionNumber).setlstat);

            // An ACH account that the gateway keeps without an expiry goes on without one.
            string account = Gateway().Profile(card.Profile, "", new Dictionary<string, string> { ["account"] = "12345678", ["bankaba"] = "011000015", ["expiry"] = "" }).acctid;
            // Saved under the ACH payment method, so the transaction below is sent as an ACH
            // charge.
            var ach = Saved(new Card { Customer = card.Customer, Profile = card.Profile, Account = account }, Shop.Method(ach: true));
            Assert.Equal(CCTranStatus.Approved, status.GetTranStatus(processor.DoTransaction(Input(CCTranType.AuthorizeOnly, 6m, ach, expiry: false))));
        }

        /// <summary>
        /// Covers the sale types and the two ways a sale is undone: a referenced credit and
        /// void-or-credit.
        /// </summary>
        [Fact]
        public void SalesAreChargedAndCreditedAtTheGateway()
        {
            var card = CardOnFile("CCP2B");
            var processor = Host.Processor<ICCTransactionProcessor>(Center);

            // The sale for 20 is captured at once, and the capture-only for 5 is tied to the
            // card's gateway profile.
            var sale = processor.DoTransaction(Input(CCTranType.AuthorizeAndCapture, 20m, card));
            var captureOnly = processor.DoTransaction(Input(CCTranType.CaptureOnly, 5m, card));
            Assert.Equal(("Queued for Capture", card.Profile), (Gateway().Inquire(sale.TransactionNumber).setlstat, Gateway().Inquire(captureOnly.TransactionNumber).profileid));

            // The credit refers to the sale and the gateway shows it as "-5.00".
            var refund = processor.DoTransaction(Input(CCTranType.Credit, 5m, card, sale.TransactionNumber));
            Assert.Equal("-5.00", Gateway().Inquire(refund.TransactionNumber).amount);
            // Partly refunded, the sale can no longer be voided: void-or-credit refunds it.
            var rest = processor.DoTransaction(Input(CCTranType.VoidOrCredit, 15m, card, sale.TransactionNumber));
            Assert.NotEqual(sale.TransactionNumber, rest.TransactionNumber);
            // The original sale can no longer be refunded once the full amount has been refunded.
            Assert.Equal("N", Gateway().Inquire(sale.TransactionNumber).refundable);
            // A fresh capture is voided.
            var voided = processor.DoTransaction(Input(CCTranType.VoidOrCredit, 5m, card, captureOnly.TransactionNumber));
            Assert.Equal("Voided", Gateway().Inquire(voided.TransactionNumber).setlstat);

            // A credit without an original transaction is still approved, as a negative amount.
            var unreferenced = processor.DoTransaction(Input(CCTranType.Credit, 3m, card));
            Assert.Equal(("A", "-3.00"), (unreferenced.ResponseCode, Gateway().Inquire(unreferenced.TransactionNumber).amount));
        }

        [Fact]
        public void CustomerProfilesAreCreatedReadAndDeleted()
        {
            // Only the code is passed to the plug-in, so the gateway profile name can come only
            // from the local customer found by that code.
            var customer = NewCustomer("CCP3");
            var profiles = Host.Processor<ICCProfileProcessor>(Center);
            string id = profiles.CreateCustomerProfile(new CustomerData { CustomerCD = "CCP3", Email = "pat@example.com" });
            Assert.StartsWith(customer.AcctName, Gateway().ProfileGet(id, "").name);
            Assert.Equal(id, profiles.GetCustomerProfile(id).CustomerProfileID);
            // Listing and updating customer profiles are unsupported and throw
            // NotSupportedException; they do not return empty results.
            Assert.Throws<NotSupportedException>(() => profiles.GetAllCustomerProfiles());
            Assert.Throws<NotSupportedException>(() => profiles.UpdateCustomerProfile(new CustomerData { CustomerProfileID = id }));

            profiles.DeleteCustomerProfile(id);
            // The gateway returns no profile id for a deleted profile.
            Assert.Null(Gateway().ProfileGet(id, "").profileid);
        }

        [Fact]
        public void PaymentProfilesAreStoredReadUpdatedListedAndDeleted()
        {
            NewCustomer("CCP4");
            var profiles = Host.Processor<ICCProfileProcessor>(Center);
            string profile = profiles.CreateCustomerProfile(new CustomerData { CustomerCD = "CCP4" });
            var address = new AddressData { Address = "1 Main St", City = "Springfield", State = "IL", Country = "US", PostalCode = "62701", FirstName = "Pat", LastName = "Sample" };
            // Returns the account id alone; the plug-in's PaymentProfileID joins it to the profile
            // with "~".
            string account = profiles.CreatePaymentProfile(profile, new CreditCardData { CardNumber = Visa, CardExpirationDate = Expiry, AddressData = address });

            var read = profiles.GetPaymentProfile(profile, account);
            // The read card shows only its last four digits, "1111", along with its card type,
            // expiry and postal code.
            Assert.Equal((profile + "~" + account, Expiry, CCCardType.Visa, "1111", "62701"),
                (read.PaymentProfileID, read.CardExpirationDate, read.CardTypeCode, read.CardNumber, read.AddressData.PostalCode));

            // The new expiry, June 2031, is stored by the gateway as "0631".
            profiles.UpdatePaymentProfile(profile, new CreditCardData { PaymentProfileID = read.PaymentProfileID, CardNumber = Visa, CardExpirationDate = new DateTime(2031, 6, 1), AddressData = address });
            Assert.Equal("0631", Gateway().ProfileGet(profile, account).expiry);
            // A card that the gateway refuses is neither stored nor updated: the caller is told.
            var refused = new CreditCardData { PaymentProfileID = read.PaymentProfileID, CardNumber = "4111111111111112", CardExpirationDate = Expiry, AddressData = address };
            // The message comes from the gateway and reaches the caller unchanged, for an update
            // and for a create alike.
            Assert.Equal("Invalid card", Assert.Throws<PXException>(() => profiles.UpdatePaymentProfile(profile, refused)).Message);
            Assert.Equal("Invalid card", Assert.Throws<PXException>(() => profiles.CreatePaymentProfile(profile, refused)).Message);
            // Only the first card is listed, so the refused create left nothing behind.
            Assert.Equal(new[] { read.PaymentProfileID }, profiles.GetAllPaymentProfiles(profile).Select(p => p.PaymentProfileID));

            profiles.DeletePaymentProfile(profile, read.PaymentProfileID);
            // After deletion no payment profiles are listed.
            Assert.Empty(profiles.GetAllPaymentProfiles(profile));
        }

        [Fact]
        public void ProfileFormsCarryTheCustomerAndTheStoredCard()
        {
            var card = CardOnFile("CCP5");
            var forms = Host.Processor<ICCHostedFormProcessor>(Center);
            var customer = new CustomerData { CustomerProfileID = card.Profile, CustomerName = card.Customer.AcctName, Email = "pat@example.com" };

            var create = forms.GetDataForCreateForm(customer);
            // The token is the Base64 of "user:password" in the default encoding, here
            // "ccuser:ccpass".
            Assert.Equal(Convert.ToBase64String(Encoding.Default.GetBytes(User + ":" + Password)), create.Token);
            Assert.Equal((card.Profile, Merchant, Host.Gateway + "/cardconnect/rest", "False"),
                (create.Parameters["profile"], create.Parameters["merchid"], create.Parameters["apiurl"], create.Parameters["isACH"]));

            // The Customer Payment Methods screen flags an ACH payment method for the form.
            PXContext.SetSlot<bool>("VCPPaymentMethodID", true);
            try
            {
                // With the ACH flag set, the form defaults the expiry to December, nine years
                // after the current year, and maps the state to region.
                var withAddress = forms.GetDataForCreateForm(customer, new AddressData { Address = "1 Main St", City = "Springfield", State = "IL", PostalCode = "62701", Country = "US" });
                Assert.Equal(("1 Main St", "IL", "12", (DateTime.Now.Year + 9).ToString()),
                    (withAddress.Parameters["address"], withAddress.Parameters["region"], withAddress.Parameters["ExpMo"], withAddress.Parameters["ExpYr"]));
            }
            finally { PXContext.SetSlot<bool>("VCPPaymentMethodID", false); }

            // Only the PaymentProfileID is passed; the expiry, masked card and e-mail below come
            // from the gateway copy of the card.
            var manage = forms.GetDataForManageForm(customer, new CreditCardData { PaymentProfileID = card.PaymentProfileID });
            // MaskedCard is the gateway's token, and the e-mail is the one stored with the card's
            // address data, not the customer's.
            Assert.Equal((card.PaymentProfileID, "12", "2029", Gateway().ProfileGet(card.Profile, card.Account).token, "alex@example.com"),
                (manage.Parameters["PaymentProfileID"], manage.Parameters["ExpMo"], manage.Parameters["ExpYr"], manage.Parameters["MaskedCard"], manage.Parameters["email"]));
        }

        [Fact]
        public void PaymentFormIsFilledFromThePaymentAndItsAnswerIsParsed()
        {
            // The payment is for 12.50 on a card saved for customer CCP6.
            var (form, payment) = PayWithForm(CardOnFile("CCP6"), 12.50m);
            var p = form.Parameters;
            // The caption shows the payment amount with a dollar sign, and the form is posted, not
            // sent by GET.
            Assert.Equal(("Charge Card for $12.50", "http://127.0.0.1:8090/Frames/CardConnectToken.aspx", false), (form.Caption, form.Url, form.UseGetMethod));
            // CPID is the customer code followed by "CCPID", for example "CCP6CCPID"; Type follows
            // from a plain payment, and postal comes from the customer's bill-to address.
            Assert.Equal(("CCP6CCPID", "AuthorizeAndCapture", "12.50", payment.RefNbr, Merchant, "62701"), (p["CPID"], p["Type"], p["Amount"], p["DocRefNbr"], p["merchid"], p["postal"]));
            // The profile named in the form exists at the gateway, so the token page can store the
            // typed card in it.
            Assert.NotNull(Gateway().ProfileGet(p["profile"], "").profileid);

            // The page posts back, URL-token encoded, the JSON of its charge: Token = "token-profile-account-retref".
            var charge = PageCharge(form);
            // The answer is built as the page sends it: the fields as JSON, turned into UTF-8
            // bytes and then URL-token encoded.
            string answer = HttpServerUtility.UrlTokenEncode(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new Dictionary<string, string>
            {
                ["Token"] = string.Join("-", charge.token, charge.profileid, charge.acctid, charge.retref), ["Type"] = p["Type"], ["Amount"] = p["Amount"],
                ["DocType"] = p["DocType"], ["DocRefNbr"] = p["DocRefNbr"], ["TranUID"] = p["TranUID"],
            })));
            // The parsed TranID puts the pieces in a fixed order: retref, type, amount,
            // "profile~account", document type, reference number and TranUID.
            Assert.Equal($"{charge.retref}-AuthorizeAndCapture-12.50-{charge.profileid}~{charge.acctid}-PMT-{payment.RefNbr}-{p["TranUID"]}",
                Host.Processor<ICCHostedPaymentFormResponseParser>(Center).Parse(answer).TranID);
        }

        [Fact]
        public void TransactionsAreLookedUpByIdUnsettledAndByCustomer()
        {
            // Another customer's charge is made first, so a by-customer lookup has to filter out a
            // transaction that is not the customer's.
            PageCharge(PayWithForm(CardOnFile("CCP7B"), 5m).Form); // another customer's, listed first
            var card = CardOnFile("CCP7");
            var (form, payment) = PayWithForm(card, 15m);
            var sale = PageCharge(form);

            // The gateway's "15.00" is read alike where a comma is the decimal point.
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            // Under de-DE the dot is a group separator, so a culture-sensitive parse of "15.00"
            // would give 1500; the expected 15 shows the amount is read with invariant rules.
            System.Threading.Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            TransactionData found;
            // The culture is restored in finally, because it belongs to the test thread that other
            // tests run on.
            try { found = new CCPaymentProcessing(PXGraph.CreateInstance<ARPaymentEntry>()).GetTransactionById(sale.retref, Center); }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
            // DocNum joins the document type and reference number, for example "PMT" followed by
            // the reference number, and TranUID comes back from the order id set by PageCharge.
            Assert.Equal((15m, CCTranType.AuthorizeAndCapture, CCTranStatus.Approved, "PMT" + payment.RefNbr, sale.profileid + "~" + sale.acctid, Guid.Parse(form.Parameters["TranUID"])),
                (found.Amount, found.TranType, found.TranStatus, found.DocNum, found.PaymentId, found.TranUID));
            // The lookup points the payment at the customer's card with that token.
            Assert.Equal(card.PMInstanceID, ARPayment.PK.Find(PXGraph.CreateInstance<ARPaymentEntry>(), "PMT", payment.RefNbr).PMInstanceID);

            // The sale is still unsettled, so it must be among the unsettled transactions.
            var getter = Host.Processor<ICCTransactionGetter>(Center);
            Assert.Contains(getter.GetUnsettledTransactions(), t => t.TranID == sale.retref);
            // The customer is the profile of the customer's card with that token.
            Assert.Equal(new[] { sale.retref }, getter.GetTransactionsByCustomer(card.Profile).Select(t => t.TranID));
            // A limit of 1 still returns the customer's own sale and not the other customer's
            // earlier charge.
            Assert.Equal(new[] { sale.retref }, getter.GetTransactionsByCustomer(card.Profile, new TransactionSearchParams { Limit = 1 }).Select(t => t.TranID));

            // A credit of the sale is looked up as a credit of its positive amount.
            var credit = Host.Processor<ICCTransactionProcessor>(Center).DoTransaction(Input(CCTranType.Credit, 3m, card, sale.retref));
            // Looking up the credit returns a positive 3, although the gateway stores "-3.00".
            var refund = getter.GetTransaction(credit.TransactionNumber);
            Assert.Equal((CCTranType.Credit, 3m), (refund.TranType, refund.Amount));
        }

        [Fact]
        public void ProfileFromATransactionIsTheCustomersOwnOrANewOneForADoNotStoreCustomer()
        {
            // The do-not-store feature is switched on for this test only; finally restores the
            // defaults.
            Host.Features(doNotStoreCard: true);
            try
            {
                var card = CardOnFile("CCP8");
                var sale = Host.Processor<ICCTransactionProcessor>(Center).DoTransaction(Input(CCTranType.AuthorizeAndCapture, 7m, card));
                var creator = Host.Processor<ICCProfileCreator>(Center);
                // With the gateway customer given, the plug-in returns the customer's existing
                // profile and card without creating new ones.
                var own = creator.GetOrCreatePaymentProfileFromTransaction(sale.TransactionNumber, new CreateTranPaymentProfileParams { PCCustomerId = card.Profile, LocalCustomerId = "CCP8" });
                Assert.Equal((card.Profile, card.PaymentProfileID), (own.CustomerProfileId, own.PaymentProfileId));

                NewCustomer("CCP8D", doNotStoreCard: true);
                // A do-not-store customer gets a new profile that holds the sale's token with
                // expiry "1229".
                var fresh = creator.GetOrCreatePaymentProfileFromTransaction(sale.TransactionNumber, new CreateTranPaymentProfileParams { LocalCustomerId = "CCP8D" });
                Assert.NotEqual(card.Profile, fresh.CustomerProfileId);
                // The account id is the part after "~" in the returned PaymentProfileID.
                var stored = Gateway().ProfileGet(fresh.CustomerProfileId, fresh.PaymentProfileId.Split('~')[1]);
                Assert.Equal((Gateway().Inquire(sale.TransactionNumber).token, "1229"), (stored.token, stored.expiry));

                // A local customer that is not found gets a new profile too.
                var unknown = creator.GetOrCreatePaymentProfileFromTransaction(sale.TransactionNumber, new CreateTranPaymentProfileParams { LocalCustomerId = "NOSUCH" });
                Assert.Equal(stored.token, Gateway().ProfileGet(unknown.CustomerProfileId, unknown.PaymentProfileId.Split('~')[1]).token);
                // The lookup by this key finds no center record.
                Assert.Null(DalreLia.DACExt.IxdeVoFeatures.VCPCCProcessingCenter.UK.Find(PXGraph.CreateInstance<CustomerMaint>(), "899999999999"));
            }
            finally { Host.Features(); }
        }

        /// <summary>
        /// Only checks that the factory returns a resolver; its behaviour is not tested here.
        /// </summary>
        [Fact]
        public void CreateProcessorHandsOutAWebhookResolver()
            => Assert.NotNull(Host.Processor<ICCWebhookResolver>(Center));

        [Fact]
        public void BypassModeAnswersWithoutTheGateway()
        {
            // The card has no customer, so Input fills the customer code and name with null
            // through the null-conditional reads.
            var card = new Card { Profile = "1", PaymentProfileID = "1~1" };
            var approve = Host.CardConnectCenter("CCBYPASS", "testpass", ("BYPASS", "True"));
            // A second bypass center is configured to decline, so both outcomes are checked
            // without the gateway.
            var decline = Host.CardConnectCenter("CCBPDECL", "testpass", ("BYPASS", "True"), ("BPSTATUS", "Decline"));

            var input = Input(CCTranType.AuthorizeAndCapture, 9m, card);
            var approved = Host.Processor<ICCTransactionProcessor>(approve).DoTransaction(input);
            Assert.Equal(("A", CCTranStatus.Approved), (approved.ResponseCode, Host.Processor<ICCTranStatusGetter>(approve).GetTranStatus(approved)));
            // Bypass answers use transaction numbers that start with "BYP".
            Assert.StartsWith("BYP", approved.TransactionNumber);
            // No order with this TranUID reached the replacement, so the approval was made up
            // without calling the gateway.
            Assert.Equal("Txn not found", Gateway("800000000001", "testuser", "testpass").InquireByOrderID(input.TranUID.ToString()).resptext);

            var declined = Host.Processor<ICCTransactionProcessor>(decline).DoTransaction(Input(CCTranType.AuthorizeAndCapture, 9m, card));
            Assert.Equal(CCTranStatus.Declined, Host.Processor<ICCTranStatusGetter>(decline).GetTranStatus(declined));
        }

        /// <summary>
        /// With Verify on, a refused card makes CreatePaymentProfile return an empty account id;
        /// without Verify the same card throws, as the profile test shows.
        /// </summary>
        [Fact]
        public void ADeclinedCardIsNotStoredWhenCardsAreVerified()
        {
            string center = Host.CardConnectCenter("CCVERIFY", "testpass", ("Verify", "True"));
            var profiles = Host.Processor<ICCProfileProcessor>(center);
            string profile = profiles.CreateCustomerProfile(new CustomerData { CustomerName = "Pat Sample" });
            Assert.Equal("", profiles.CreatePaymentProfile(profile, new CreditCardData { CardNumber = "4111111111111112", CardExpirationDate = Expiry, AddressData = new AddressData() }));
            // The profile still lists only account "1", so the refused card was not stored.
            Assert.Equal(new[] { "1" }, Gateway("800000000001", "testuser", "testpass").ProfileGetAll(profile).Select(a => a.acctid));
        }

        [Fact]
        public void ASavedCardTheGatewayNoLongerHasIsRefusedOrDeclined()
        {
            var card = CardOnFile("CCPX");
            // The full "profile~account" id is passed, and the account is removed at the gateway
            // while the local row stays.
            Host.Processor<ICCProfileProcessor>(Center).DeletePaymentProfile(card.Profile, card.PaymentProfileID);
            var processor = Host.Processor<ICCTransactionProcessor>(Center);

            // Without an expiry the plug-in asks the gateway for one and refuses the charge.
            var missing = Assert.Throws<PXException>(() => processor.DoTransaction(Input(CCTranType.AuthorizeAndCapture, 4m, card, expiry: false)));
            Assert.Equal("Missing or Invalid Expiration Date", missing.Message);

            // With one, the gateway declines the unknown profile.
            var input = Input(CCTranType.AuthorizeAndCapture, 4m, card);
            // When an expiry is given the charge reaches the gateway, which declines the missing
            // account; the plug-in reports "D" and Declined.
            var declined = processor.DoTransaction(input);
            Assert.Equal(("D", CCTranStatus.Declined), (declined.ResponseCode, Host.Processor<ICCTranStatusGetter>(Center).GetTranStatus(declined)));
            var held = Gateway().InquireByOrderID(input.TranUID.ToString());
            // The gateway stored the attempt with respstat "C", and the transaction getter reports
            // it as HeldForReview, unlike the Declined result above.
            Assert.Equal("C", held.respstat);
            Assert.Equal(CCTranStatus.HeldForReview, Host.Processor<ICCTransactionGetter>(Center).GetTransaction(held.retref).TranStatus);

            var forms = Host.Processor<ICCHostedFormProcessor>(Center);
            // A manage form for the deleted card fails with the gateway's "Invalid Profile"
            // message.
            var invalid = Assert.Throws<PXException>(() => forms.GetDataForManageForm(new CustomerData { CustomerProfileID = card.Profile }, new CreditCardData { PaymentProfileID = card.PaymentProfileID, CardExpirationDate = Expiry }));
            Assert.Equal("Invalid Profile", invalid.Message);
        }
    }
}
