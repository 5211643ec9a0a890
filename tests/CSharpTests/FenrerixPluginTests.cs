/*
 * Exercises the Fenrerix plug-in through the host's processing interfaces, each resolved for a
 * processing center that Host.FenrerixCenter sets up, and reads back what the gateway stored
 * through a second Client that holds the default credentials. Helpers build the common paths: Card
 * makes a contact and vault through the profile processor, Run sends one transaction through
 * DoTransaction, PayWithForm opens the hosted payment form from a new payment, and PageCharge
 * charges the gateway as the token page would. The plug-in sends a transaction's TranUID, in its
 * "N" form, as the gateway order number, and HeldByOrder and PageCharge rely on that link. Each
 * test uses its own center id and customer code, so the records they create stay apart.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Fenrerix.Wrappers.MiteNo;
using Fenrerix.Wrappers.MiteNo.Objects;
using Newtonsoft.Json;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Common;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.AR.GraphExtensions;
using Xunit;
using Status = Fenrerix.Wrappers.MiteNo.Constant.Enums.StatusID;

namespace CSharpTests
{
    /// <summary>
    /// The Fenrerix plug-in (PF) as the host calls it, on processing centers that point at the gateway replacement; what
    /// the gateway holds is read back with the wrapper and the replacement's default credentials.
    /// </summary>
    public class FenrerixPluginTests
    {
        const string Visa = "4111111111111111";
        /// <summary>
        /// This Client has no LocationID, so every call passes the location itself; its credentials
        /// are the same ones the form parameters are expected to carry.
        /// </summary>
        static readonly Client Gateway = new Client { URL = Host.Gateway + "/fenrerix/api", DeveloperID = "dev-1", UserID = "user-1", UserApiKey = "api-key-1" };

        /// <summary>
        /// Short form used throughout to get the processor of type T that Host configures for a
        /// center.
        /// </summary>
        static T P<T>(string center) where T : class => Host.Processor<T>(center);

        /// <summary>A new contact with a card stored in its vault, through the profile processor.</summary>
        static (string Contact, string Vault) Card(string center, int expiryYear = 2030)
        {
            var profiles = P<ICCProfileProcessor>(center);
            string contact = profiles.CreateCustomerProfile(new CustomerData { CustomerCD = "C-" + center, CustomerName = "Pat Sample" });
            // The new contact's id is passed to CreatePaymentProfile, which returns the vault id.
            // The expiry month is always December, so a past expiryYear yields an expired card.
            return (contact, profiles.CreatePaymentProfile(contact, new CreditCardData { CardNumber = Visa, CardExpirationDate = new DateTime(expiryYear, 12, 1) }));
        }

        /// <summary>
        /// Each call gets its own TranUID unless the test passes one so that it can find the charge
        /// later by order number. References to earlier transactions go in OrigTranID and stored
        /// cards in PaymentProfileID, and the document data is fixed.
        /// </summary>
        static ProcessingResult Run(string center, CCTranType type, decimal amount, string vault = null, string orig = null, Guid? uid = null)
            => P<ICCTransactionProcessor>(center).DoTransaction(new ProcessingInput
            {
                TranType = type, Amount = amount, CuryID = "USD", TranUID = uid ?? Guid.NewGuid(), OrigTranID = orig,
                CardData = new CreditCardData { PaymentProfileID = vault }, DocumentData = new DocumentData { DocType = "PMT", DocRefNbr = "000001" }
            });

        /// <summary>
        /// Reads the gateway's own record of a transaction, apart from what the plug-in returned.
        /// </summary>
        static Transaction Held(string id) => Gateway.RunInquiry(id);

        /// <summary>
        /// Single fails the test unless exactly one gateway transaction carries this order number.
        /// </summary>
        static int? HeldByOrder(Guid uid) => Gateway.RunInquiryByOrderNum(uid.ToString("N")).Single().status_id;

        static Customer NewCustomer(string cd, string name)
        {
            var customers = PXGraph.CreateInstance<CustomerMaint>();
            var customer = customers.CurrentCustomer.Insert(new Customer { AcctCD = cd, AcctName = name });
            // The customer is saved so that the payment entry and payment method graphs used later
            // can find it by its BAccountID.
            customers.Actions.PressSave();
            return customer;
        }

        /// <summary>A payment of a new customer at the center, opened in the center's hosted payment form on the Payments screen.</summary>
        static (HostedFormData Form, ARPayment Payment) PayWithForm(string center, string customerCD, decimal amount)
        {
            var customer = NewCustomer(customerCD, "Pat Sample");
            var payments = PXGraph.CreateInstance<ARPaymentEntry>();
            // The payment names the center and payment method that the hosted form is opened for,
            // and its amount reaches the form as Amount.
            payments.Document.Current = payments.Document.Insert(new ARPayment
            {
                DocType = ARDocType.Payment, CustomerID = customer.BAccountID, PaymentMethodID = "VISA", ProcessingCenterID = center, CuryOrigDocAmt = amount
            });
            var transactions = payments.GetExtension<ARPaymentEntryPaymentTransaction>();
            PXContext.Session["CCPaymentConnectorUrl"] = "http://127.0.0.1/Frames/PaymentConnector.html"; // the host's connector page, for this request
            // The session value is cleared in finally even when the press throws, so the connector
            // URL does not stay behind for later calls.
            try { transactions.payCCPaymentHF.Press(); }
            finally { PXContext.Session["CCPaymentConnectorUrl"] = null; }
            // After the press, the form data sits on the extension, and the payment is returned as
            // the graph's current row so that its RefNbr can be checked.
            return (transactions.PaymentForm, payments.Document.Current);
        }

        /// <summary>What the token page charges for the form: the typed card, with the form's TranUID as order number.</summary>
        static Transaction PageCharge(HostedFormData form, string location, string card = Visa)
            => Gateway.RunSale(new Transaction
            {
                payment_method = "cc", account_number = card, exp_date = "1230", transaction_amount = decimal.Parse(form.Parameters["Amount"]),
                location_id = location, order_num = Guid.Parse(form.Parameters["TranUID"]).ToString("N"), contact_id = form.Parameters["ContactID"]
            });

        /// <summary>Runs a call that must fail with PXException, and returns what it traced.</summary>
        static string TracedFailure(Action call)
        {
            var trace = new StringWriter();
            var listener = new TextWriterTraceListener(trace);
            // The listener joins the process-wide Trace.Listeners, so whatever the plug-in traces
            // during the call lands in this writer.
            Trace.Listeners.Add(listener);
            try { Assert.Throws<PXException>(call); }
            finally { listener.Flush(); Trace.Listeners.Remove(listener); }
            return trace.ToString();
        }

        [Fact]
        public void SettingsAreExportedAndCredentialsTestedAtTheLocation()
        {
            // The three centers differ only in credentials: a good one, one with a wrong API key
            // and one with an empty location id.
            string good = Host.FenrerixCenter("FXCRED"), badKey = Host.FenrerixCenter("FXBADKEY", "wrong"), noLocation = Host.FenrerixCenter("FXNOLOC", location: "");
            var plugin = Host.Plugin(good);
            Assert.Equal(new[] { "ApiUrl", "LocationID", "DevID", "UserID", "UserApiKey" }, plugin.ExportSettings().Select(s => s.DetailID));
            // An empty string from ValidateSettings means the value is accepted.
            Assert.Equal("", plugin.ValidateSettings(new SettingsValue { DetailID = "LocationID", Value = "loc-1" }));
            // Success here means no exception is thrown. The failing cases below both throw
            // PXException, so only their traced text tells them apart.
            plugin.TestCredentials(Host.Settings(good));

            Assert.Contains("Unauthorized:", TracedFailure(() => Host.Plugin(badKey).TestCredentials(Host.Settings(badKey))));
            Assert.Contains("Unable to create connection", TracedFailure(() => Host.Plugin(noLocation).TestCredentials(Host.Settings(noLocation))));
        }

        [Fact]
        public void TransactionsOnAStoredCardReachTheGateway()
        {
            string center = Host.FenrerixCenter("FXTRAN");
            string vault = Card(center).Vault;

            // AuthorizeOnly leaves the gateway record as an auth-only sale, which the status
            // getter maps to Approved, and the plug-in passes the gateway's auth code through.
            var auth = Run(center, CCTranType.AuthorizeOnly, 10m, vault);
            Assert.Equal((CCTranStatus.Approved, (int?)Status.AuthOnlySale), (P<ICCTranStatusGetter>(center).GetTranStatus(auth), Held(auth.TransactionNumber).status_id));
            Assert.Equal(Held(auth.TransactionNumber).auth_code, auth.AuthorizationNbr);
            // Capturing 8 of the authorized 10 turns the same record into an approved sale whose
            // amount drops to 8.
            Run(center, CCTranType.PriorAuthorizedCapture, 8m, orig: auth.TransactionNumber);
            Assert.Equal(((int?)Status.ApprovedSale, (decimal?)8m), (Held(auth.TransactionNumber).status_id, Held(auth.TransactionNumber).transaction_amount));

            string sale = Run(center, CCTranType.AuthorizeAndCapture, 20m, vault).TransactionNumber;
            // CaptureOnly on the stored card is recorded like an ordinary sale.
            string captureOnly = Run(center, CCTranType.CaptureOnly, 5m, vault).TransactionNumber;
            Assert.Equal(((int?)Status.ApprovedSale, (int?)Status.ApprovedSale), (Held(sale).status_id, Held(captureOnly).status_id));
            Run(center, CCTranType.Void, 5m, orig: captureOnly);
            // A Credit that names the sale becomes a refund pointing back to it, here 6 of the 20,
            // while a Credit that names only the vault becomes a refund on that vault.
            var credit = Held(Run(center, CCTranType.Credit, 6m, orig: sale).TransactionNumber);
            var unreferenced = Held(Run(center, CCTranType.Credit, 3m, vault).TransactionNumber);
            Assert.Equal(((int?)Status.Voided, (int?)Status.Refunded, sale), (Held(captureOnly).status_id, credit.status_id, credit.previous_transaction_id));
            Assert.Equal(((int?)Status.Refunded, vault), (unreferenced.status_id, unreferenced.account_vault_id));

            // VoidOrCredit on the sale ends with the sale itself voided rather than with a new
            // refund.
            Run(center, CCTranType.VoidOrCredit, 20m, orig: sale);
            Assert.Equal((int?)Status.Voided, Held(sale).status_id);
        }

        [Fact]
        public void DeclinedFailedAndRefusedTransactionsAreNotApproved()
        {
            string center = Host.FenrerixCenter("FXERR");
            var status = P<ICCTranStatusGetter>(center);
            string vault = Card(center).Vault;

            // A card past its expiry is declined; an amount over the location's limit fails at the gateway.
            Guid declinedUid = Guid.NewGuid(), failedUid = Guid.NewGuid();
            // A vault with a past expiry year is declined; the decline comes back as a result
            // rather than being thrown, with response text DECLINE.
            var declined = Run(center, CCTranType.AuthorizeAndCapture, 10m, Card(center, 2020).Vault, uid: declinedUid);
            Assert.Equal((CCTranStatus.Declined, "DECLINE", (int?)Status.Declined), (status.GetTranStatus(declined), declined.ResponseText, HeldByOrder(declinedUid)));
            // A failed charge is thrown as a PXException with message Error, unlike a decline, yet
            // the gateway still records it as Failed under its order number.
            Assert.Equal("Error", Assert.Throws<PXException>(() => Run(center, CCTranType.AuthorizeAndCapture, 20000m, vault, uid: failedUid)).Message);
            Assert.Equal((int?)Status.Failed, HeldByOrder(failedUid));

            // The gateway refuses an unknown vault: no transaction, an error.
            var unknown = Run(center, CCTranType.AuthorizeAndCapture, 10m, "no-such-vault");
            // No TransactionNumber comes back because the gateway created nothing, and the status
            // getter reports Error rather than Declined.
            Assert.Equal((CCTranStatus.Error, null), (status.GetTranStatus(unknown), unknown.TransactionNumber));

            // A voided sale can be neither voided nor refunded.
            string sale = Run(center, CCTranType.AuthorizeAndCapture, 10m, vault).TransactionNumber;
            Run(center, CCTranType.Void, 10m, orig: sale);
            // The sale is already voided, so VoidOrCredit throws CCProcessingException rather than
            // returning a result.
            Assert.Throws<CCProcessingException>(() => Run(center, CCTranType.VoidOrCredit, 10m, orig: sale));
        }

        [Fact]
        public void CustomerProfilesAreContactsAtTheLocation()
        {
            string center = Host.FenrerixCenter("FXCUST");
            var profiles = P<ICCProfileProcessor>(center);
            string id = profiles.CreateCustomerProfile(new CustomerData { CustomerCD = "C-FXCUST", CustomerName = "Pat Sample" });
            var contact = Gateway.GetContact(id);
            // The customer code becomes the contact's first name and the customer name its last
            // name, at the center's location.
            Assert.Equal(("C-FXCUST", "Pat Sample", "loc-1"), (contact.first_name, contact.last_name, contact.location_id));
            var read = profiles.GetCustomerProfile(id);
            // Reading the profile back joins first and last name with a tilde, the same form the
            // hosted forms send as name.
            Assert.Equal((id, "C-FXCUST~Pat Sample"), (read.CustomerProfileID, read.CustomerName));
            Assert.Throws<NotSupportedException>(() => profiles.UpdateCustomerProfile(read));
            Assert.Throws<NotSupportedException>(() => profiles.GetAllCustomerProfiles());

            // Deleting removes the gateway contact, after which both the gateway and the processor
            // read null.
            profiles.DeleteCustomerProfile(id);
            Assert.Null(Gateway.GetContact(id));
            Assert.Null(profiles.GetCustomerProfile(id));
        }

        [Fact]
        public void PaymentProfilesAreVaultsOfTheContact()
        {
            string center = Host.FenrerixCenter("FXCARD");
            var profiles = P<ICCProfileProcessor>(center);
            var (contact, vault) = Card(center);
            var card = profiles.GetPaymentProfile(contact, vault);
            // The profile is rebuilt from the vault: the last four digits as card number, brand
            // code VIS, and an expiry on the first day of the stored month.
            Assert.Equal((vault, "1111", "VIS", new DateTime(2030, 12, 1)), (card.PaymentProfileID, card.CardNumber, card.CardType, card.CardExpirationDate));

            var address = new AddressData { Address = "1 Main St", City = "Springfield", State = "IL", PostalCode = "62701" };
            // The update sends only expiry and billing address; the new expiry comes back as
            // month-year digits, and the vault stays with its contact.
            profiles.UpdatePaymentProfile(contact, new CreditCardData { PaymentProfileID = vault, CardExpirationDate = new DateTime(2031, 1, 1), AddressData = address });
            var held = Gateway.GetVault(vault);
            Assert.Equal(("0131", "62701", contact), (held.exp_date, held.billing_zip, held.contact_id));
            var listed = profiles.GetAllPaymentProfiles(contact).Single();
            Assert.Equal((vault, "Springfield", new DateTime(2031, 1, 1)), (listed.PaymentProfileID, listed.AddressData.City, listed.CardExpirationDate));

            profiles.DeletePaymentProfile(contact, vault);
            Assert.Null(Gateway.GetVault(vault));
            Assert.Empty(profiles.GetAllPaymentProfiles(contact));
            // After deletion the vault is gone from the gateway, the contact's list is empty, and
            // a single read returns null.
            Assert.Null(profiles.GetPaymentProfile(contact, vault));
        }

        [Fact]
        public void ProfileFormsCarryTheCenterTheCustomerAndTheCard()
        {
            string center = Host.FenrerixCenter("FXFORM");
            var forms = P<ICCHostedFormProcessor>(center);
            var (contact, vault) = Card(center);
            var customer = new CustomerData { CustomerProfileID = contact, CustomerCD = "C-FXFORM", CustomerName = "Pat Sample", Email = "pat@example.com" };

            var create = forms.GetDataForCreateForm(customer).Parameters;
            // The create-form parameters carry the center's gateway credentials and API URL for
            // the form page, with edit set to false for a new card.
            Assert.Equal(("false", contact, "loc-1", "dev-1", "user-1", "api-key-1", "C-FXFORM~Pat Sample", Host.Gateway + "/fenrerix/api"),
                (create["edit"], create["ContactID"], create["LocationID"], create["DeveloperID"], create["UserID"], create["UserApiKey"], create["name"], create["apiurl"]));
            var address = new AddressData { Address = "1 Main St", City = "Springfield", State = "IL", PostalCode = "62701", Country = "US" };
            var withAddress = forms.GetDataForCreateForm(customer, address).Parameters;
            // Passing an address adds its parts under the form's own keys, such as state as region
            // and postal code as postal.
            Assert.Equal((contact, "1 Main St", "Springfield", "IL", "62701", "US"),
                (withAddress["ContactID"], withAddress["address"], withAddress["city"], withAddress["region"], withAddress["postal"], withAddress["country"]));

            var manage = forms.GetDataForManageForm(customer, new CreditCardData { PaymentProfileID = vault }).Parameters;
            // The manage-form parameters set edit to true and describe the stored card: expiry
            // split into month and four-digit year, and the number masked as first six, six x,
            // last four.
            Assert.Equal(("true", vault, "12", "2030", "411111xxxxxx1111"), (manage["edit"], manage["PaymentProfileID"], manage["ExpMo"], manage["ExpYr"], manage["MaskedCard"]));
            var unknown = new CreditCardData { PaymentProfileID = "no-such-vault" };
            // An unknown vault fails with the message Invalid Profile instead of returning form
            // data.
            Assert.Equal("Invalid Profile", Assert.Throws<PXException>(() => forms.GetDataForManageForm(customer, unknown)).Message);
        }

        [Fact]
        public void PaymentFormIsOpenedForANewContactAndItsAnswerParsed()
        {
            string center = Host.FenrerixCenter("FXPAYFORM");
            var (form, payment) = PayWithForm(center, "C-FXPAYFORM", 12.5m);
            var p = form.Parameters;
            // The form posts to a token page in the same folder as the connector URL that
            // PayWithForm set, and the caption shows the amount to two decimals, so 12.5 becomes
            // $12.50.
            Assert.Equal(("http://127.0.0.1/Frames/FenrerixConnectToken.aspx", false, "Charge Card for $12.50"), (form.Url, form.UseGetMethod, form.Caption));
            Assert.Equal(("loc-1", "AuthorizeAndCapture", payment.RefNbr, "C-FXPAYFORM~Pat Sample"), (p["LocationID"], p["Type"], p["DocRefNbr"], p["name"]));
            // Opening the form created a gateway contact for the new customer, with the customer
            // code as its first name.
            Assert.Equal("C-FXPAYFORM", Gateway.GetContact(p["ContactID"]).first_name);

            // The page posts back, URL-token encoded, the JSON of its charge: Token = "cc|contact|vault|transaction".
            var answer = JsonConvert.SerializeObject(new Dictionary<string, string>
            {
                ["Token"] = "cc|" + p["ContactID"] + "||tran-1", ["Type"] = p["Type"], ["Amount"] = p["Amount"], ["DocType"] = p["DocType"], ["DocRefNbr"] = p["DocRefNbr"], ["TranUID"] = p["TranUID"]
            });
            // The token is the base64 of the JSON's UTF-8 bytes, made URL-safe: trailing padding
            // is dropped, + becomes - and / becomes _.
            string base64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(answer));
            // The number of padding characters removed, 0 to 2, is appended as a digit, so a
            // base64 string ending in == gets the suffix 2.
            string urlToken = base64.TrimEnd('=').Replace('+', '-').Replace('/', '_') + (base64.Length - base64.TrimEnd('=').Length);
            // TranID joins, with pipes, the gateway transaction id, type, amount, contact,
            // document type, reference number and TranUID; the token's vault part, left empty
            // here, does not appear.
            Assert.Equal($"tran-1|AuthorizeAndCapture|{p["Amount"]}|{p["ContactID"]}|PMT|{payment.RefNbr}|{p["TranUID"]}",
                P<ICCHostedPaymentFormResponseParser>(center).Parse(urlToken).TranID);
        }

        [Fact]
        public void TransactionsAreFoundByIdByOrderAndAmongTheUnsettledOfTheCenter()
        {
            // A new location keeps the unsettled list down to this test's charges, so Single
            // holds.
            string location = Gateway.CreateLocation(new Location { name = "Lookup" }).id;
            string center = Host.FenrerixCenter("FXLOOK", location: location);
            var form = PayWithForm(center, "C-FXLOOK", 30m).Form;
            // The charge goes straight to the gateway with the form's TranUID as order number and
            // the form's contact.
            var sale = PageCharge(form, location);
            var getter = P<ICCTransactionGetter>(center);

            var pending = getter.GetUnsettledTransactions().Single();
            // The unsettled record maps back to host terms: TranUID from the order number, contact
            // as customer id, type AuthorizeAndCapture, status Approved and brand VIS.
            Assert.Equal((sale.id, 30m, Guid.Parse(form.Parameters["TranUID"]), form.Parameters["ContactID"], CCTranType.AuthorizeAndCapture, CCTranStatus.Approved, "VIS"),
                (pending.TranID, pending.Amount, pending.TranUID, pending.CustomerId, pending.TranType, pending.TranStatus, pending.CardType));
            Assert.Equal(sale.id, getter.GetTransactionsByCustomer(form.Parameters["ContactID"]).Single().TranID);
            Assert.Empty(getter.GetTransactionsByCustomer("another-contact"));
            // GetTransaction also resolves an order number, here the form's TranUID, to the sale.
            Assert.Equal(sale.id, getter.GetTransaction(sale.order_num).TranID);

            string auth = Run(center, CCTranType.AuthorizeOnly, 5m, Card(center).Vault).TransactionNumber;
            var credit = getter.GetTransaction(Run(center, CCTranType.Credit, 10m, orig: sale.id).TransactionNumber);
            // Types are read from the gateway records: the authorization maps to AuthorizeOnly,
            // and the refund of 10 against the sale maps to Credit.
            Assert.Equal((CCTranType.AuthorizeOnly, CCTranType.Credit, 10m), (getter.GetTransaction(auth).TranType, credit.TranType, credit.Amount));
            Run(center, CCTranType.Void, 5m, orig: auth);
            // Once voided, the same authorization reads back as type Void.
            Assert.Equal(CCTranType.Void, getter.GetTransaction(auth).TranType);

            // A page of a customer's transactions is taken from that customer's own.
            var other = PayWithForm(center, "C-FXLOOK2", 12m).Form;
            // Even with Limit 1 the result belongs to the second customer, so the limit applies
            // within that customer's transactions rather than to the center's whole list.
            Assert.Equal(PageCharge(other, location).id, getter.GetTransactionsByCustomer(other.Parameters["ContactID"], new TransactionSearchParams { Limit = 1 }).Single().TranID);
        }

        [Fact]
        public void LookupOfADeclinedFormChargeOrAnUnknownIdIsNotApproved()
        {
            string location = Gateway.CreateLocation(new Location { name = "Declines" }).id;
            string center = Host.FenrerixCenter("FXLOOKERR", location: location);
            var form = PayWithForm(center, "C-FXLOOKERR", 9m).Form;
            // The page charge uses the card number that fails the number check, so the gateway
            // records a decline for the form.
            PageCharge(form, location, "4111111111111112");
            var getter = P<ICCTransactionGetter>(center);

            // Declined charges still appear among the unsettled, with status Declined and their
            // own type and amount.
            var declined = getter.GetUnsettledTransactions().Single();
            Assert.Equal((CCTranStatus.Declined, CCTranType.AuthorizeAndCapture, 9m), (declined.TranStatus, declined.TranType, declined.Amount));
            // An unknown id yields null rather than an exception.
            Assert.Null(getter.GetTransaction("no-such-transaction"));
            // A decline of a charge that no payment here sent.
            Assert.Equal(CCTranStatus.Declined, getter.GetTransaction(Gateway.RunCCSale(location, 5m, "4111111111111112", "1230", null).id).TranStatus);
        }

        [Fact]
        public void PaymentProfileIsKeptOrMadeFromATransaction()
        {
            string center = Host.FenrerixCenter("FXCREATOR");
            var customer = NewCustomer("C-FXCREATOR", "Pat Q Sample");
            var (contact, vault) = Card(center);
            var cards = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            // Saves a payment method of the customer at this center that records the contact as
            // its profile id.
            cards.CustomerPaymentMethod.Insert(new CustomerPaymentMethod { BAccountID = customer.BAccountID, PaymentMethodID = "VISA", CCProcessingCenterID = center, CustomerCCPID = contact });
            cards.Actions.PressSave();
            var creator = P<ICCProfileCreator>(center);

            // The customer's own contact paid with its vault: both are kept.
            string sale = Run(center, CCTranType.AuthorizeAndCapture, 10m, vault).TransactionNumber;
            // When the sale's contact and vault match the given customer profile, the creator
            // returns them as they are instead of making new records.
            var kept = creator.GetOrCreatePaymentProfileFromTransaction(sale, new CreateTranPaymentProfileParams { PCCustomerId = contact, LocalCustomerId = "C-FXCREATOR" });
            Assert.Equal((contact, vault), (kept.CustomerProfileId, kept.PaymentProfileId));

            // A keyed charge without a customer profile: a new contact from the customer's name, a vault from the charge.
            var keyed = Gateway.RunCCSale("loc-1", 5m, "5454545454545454", "1230", null);
            // Without PCCustomerId, the creator builds a new contact from the local customer's
            // name, keeping only the first and last word of a three-word name, and a vault from
            // the charge's card.
            var made = creator.GetOrCreatePaymentProfileFromTransaction(keyed.id, new CreateTranPaymentProfileParams { LocalCustomerId = "C-FXCREATOR" });
            var newContact = Gateway.GetContact(made.CustomerProfileId);
            var newVault = Gateway.GetVault(made.PaymentProfileId);
            // The new vault carries the charge's brand as mc, its last four digits and its expiry
            // digits.
            Assert.Equal(("Pat", "Sample", "mc", "5454", "1230"), (newContact.first_name, newContact.last_name, newVault.account_type, newVault.last_four, newVault.exp_date));
        }

        /// <summary>
        /// Checks only that the resolver handed out for a center implements ICCWebhookResolver;
        /// nothing is sent to it.
        /// </summary>
        [Fact]
        public void WebhookResolverIsHandedOut()
            => Assert.IsAssignableFrom<ICCWebhookResolver>(Host.Processor<ICCWebhookResolver>(Host.FenrerixCenter("FXHOOK")));
    }
}
