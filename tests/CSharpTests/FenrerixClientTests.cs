/*
 * Drives the wrapper's Client against the gateway at Host.Gateway, with one xUnit fact for each
 * area of the API: locations, contacts and vaults, card transactions, token and ACH transactions,
 * terminals, quick invoices, and error reporting. Every test uses the Client built in the field
 * initializer, with the same credentials and default location. Tests create their own records and,
 * where they delete them, check that a later read returns null rather than throwing. Error cases
 * read the Client's LastErrors and LastErrorCode after a call has returned null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Fenrerix.Wrappers.MiteNo;
using Fenrerix.Wrappers.MiteNo.Objects;
using Server = Gateways.Server;
using Newtonsoft.Json.Linq;
using Xunit;
using static Fenrerix.Wrappers.MiteNo.Constant.Enums;

namespace CSharpTests
{
    /// <summary>001's Client against the gateway replacement (stubs/Gateways), started in-process on 127.0.0.1.</summary>
    public class FenrerixClientTests
    {
        static readonly string Url = Host.Gateway + "/fenrerix/api";
        /// <summary>
        /// Loc must name a location the gateway already holds, with terminals term-1 and term-2;
        /// the card constant passes the number check, and its first six and last four digits are
        /// asserted below.
        /// </summary>
        const string Loc = "loc-1", Visa = "4111111111111111";
        /// <summary>
        /// This is an instance field, not a static one, because the last test overwrites
        /// UserApiKey; xUnit builds a new class instance for each test, so the wrong key never
        /// reaches the other tests.
        /// </summary>
        readonly Client client = new Client { URL = Url, DeveloperID = "dev-1", UserID = "user-1", UserApiKey = "api-key-1", LocationID = Loc };

        [Fact]
        public void LocationsWithTheirTerminals()
        {
            // Single fails the test if the location is listed twice or not at all, and the
            // terminal ids are compared in order.
            var info = client.GetLocationInfo().locationinfos.Single(l => l.id == Loc);
            Assert.Equal(new[] { "term-1", "term-2" }, info.terminals.Select(t => t.id));
            var created = client.CreateLocation(new Location { name = "Warehouse", city = "Springfield" });
            // The record returned by create is edited and sent back whole, and the change is
            // checked both in the update's reply and in a fresh read.
            created.city = "Shelbyville";
            Assert.Equal("Shelbyville", client.UpdateLocation(created).city);
            Assert.Equal("Shelbyville", client.GetLocation(created.id).city);
            Assert.Contains(client.GetLocations(), l => l.id == created.id);
            // DeleteLocation reports success as true, and a read afterwards yields null rather
            // than an exception.
            Assert.True(client.DeleteLocation(created.id));
            Assert.Null(client.GetLocation(created.id));
        }

        [Fact]
        public void ContactsAndAccountVaults()
        {
            var contact = client.CreateContact(Loc, "Pat", "Sample");
            Assert.Equal("Sample", client.GetContact(contact.id).last_name);
            Assert.Contains(client.GetContacts(Loc), c => c.id == contact.id);
            // The first argument is an empty title; the reply derives the brand and the masked
            // digits from the number.
            var vault = client.CreateVaultCC("", "cc", Loc, Visa, "1230");
            Assert.Equal(("visa", "411111", "1111"), (vault.account_type, vault.first_six, vault.last_four));
            // Expiry is written as two-digit month then two-digit year, so 0131 replaces 1230, and
            // the read-back shows that the stored vault changed.
            client.UpdateVaultCC(vault.id, "0131", "1 Main St", "Springfield", "IL", "62701");
            var read = client.GetVault(vault.id);
            Assert.Equal(("0131", "62701"), (read.exp_date, read.billing_zip));
            // A vault made from a contact's sale belongs to that contact.
            var sale = client.RunSale(new Transaction { payment_method = "cc", account_number = Visa, exp_date = "1230", transaction_amount = 30m, location_id = Loc, contact_id = contact.id });
            // Only this vault is tied to the contact, because the one made by CreateVaultCC has no
            // contact; GetVaults(contact) therefore holds exactly one entry.
            var fromSale = client.CreateVaultFromTran(sale.id, "cc", Loc);
            Assert.Equal(fromSale.id, client.GetVaults(contact.id).Single().id);
            Assert.True(client.DeleteVault(vault.id));
            Assert.Null(client.GetVault(vault.id));
            Assert.True(client.DeleteContact(contact.id));
            Assert.Null(client.GetContact(contact.id));
        }

        [Fact]
        public void CardAuthorizationLifecycleAndInquiries()
        {
            // A fresh order number keeps the order-number inquiries below from matching any other
            // charge.
            var order = Guid.NewGuid().ToString("N");
            var auth = client.RunCCAuthorize(Loc, 10m, Visa, "1230", order);
            Assert.Equal((int)StatusID.AuthOnlySale, auth.status_id);
            // The amounts trace through the lifecycle: authorizing 10 and incrementing by 5 gives
            // 15, capturing 15 makes it an approved sale, and a partial reversal of 3 leaves 12.
            Assert.Equal(15m, client.RunAuthIncrement(auth.id, 5m).transaction_amount);
            Assert.Equal((int)StatusID.ApprovedSale, client.RunCCCapture(auth.id, 15m).status_id);
            Assert.Equal(12m, client.RunPartialReversal(auth.id, 3m).transaction_amount);
            // The refund of 2 is its own transaction of Refund type, and neither it nor its void
            // changes the original, which the inquiry still reads as 12.
            var refund = client.RunRefund("cc", auth.id, 2m);
            Assert.Equal(((int)StatusID.Refunded, (int)TypeID.Refund), (refund.status_id, refund.type_id));
            Assert.Equal((int)StatusID.Voided, client.RunCCVoid(refund.id).status_id);
            Assert.Equal(12m, client.RunInquiry(auth.id).transaction_amount);
            Assert.Equal(auth.id, client.RunInquiryByOrderNum(order).Single().id);
            // With order_num and status "true" the filter finds the one sale, while the same order
            // with status "false" finds nothing.
            Assert.Single(client.RunFilteredInquiry("", new Dictionary<string, string> { { "order_num", order }, { "status", "true" } }));
            Assert.Empty(client.RunFilteredInquiry("", new Dictionary<string, string> { { "order_num", order }, { "status", "false" } }));
        }

        [Fact]
        public void TokenKeyedAndAchTransactions()
        {
            var vault = client.CreateVaultCC("Card on file", "cc", Loc, Visa, "1230");
            // Token calls take the vault id in place of card number and expiry, and the last
            // argument, an order number, is left null.
            Assert.Equal((int)StatusID.ApprovedSale, client.RunTokenCCSale(Loc, 5m, vault.id, null).status_id);
            Assert.Equal((int)StatusID.AuthOnlySale, client.RunTokenCCAuthorize(Loc, 5m, vault.id, null).status_id);
            Assert.Equal((int)StatusID.Refunded, client.RunTokenCCRefund(Loc, 5m, vault.id, null).status_id);
            Assert.Equal((int)StatusID.Refunded, client.RunCCRefund(Loc, 5m, Visa, "1230", null).status_id);
            // The object overloads name the transaction in the body.
            var auth = client.RunAuthorize(new Transaction { account_vault_id = vault.id, transaction_amount = 8m, location_id = Loc });
            // Capturing the full 8 turns the authorization into an approved sale, which the void
            // then reverses.
            Assert.Equal((int)StatusID.ApprovedSale, client.RunCapture(new Transaction { id = auth.id, transaction_amount = 8m }).status_id);
            Assert.Equal((int)StatusID.Voided, client.RunVoid(new Transaction { id = auth.id }).status_id);
            // An ACH sale comes back Pending with Debit type, whereas the card sales above come
            // back approved.
            var ach = client.RunACHSale(Loc, 40m, "011000015", "12345678", "Lee Sample", null);
            Assert.Equal(((int)StatusID.Pending, (int)TypeID.Debit), (ach.status_id, ach.type_id));
            // A vault made from the ACH sale is charged and refunded by token; the token refund
            // comes back as Credit, while the keyed ACH refund comes back as Refund.
            var achVault = client.CreateVaultFromTran(ach.id, "ach", Loc);
            Assert.Equal((int)TypeID.Debit, client.RunTokenACHSale(Loc, 10m, achVault.id, null).type_id);
            Assert.Equal((int)TypeID.Credit, client.RunTokenACHRefund(Loc, 10m, achVault.id, null).type_id);
            Assert.Equal((int)TypeID.Refund, client.RunACHRefund(Loc, 10m, "011000015", "12345678", "Lee Sample", null).type_id);
        }

        [Fact]
        public void TerminalTransactionsAndDeviceTerms()
        {
            // No card number is passed, because the terminal supplies the card; the last four
            // digits and terminal id in the reply come from term-1.
            var sale = client.RunTerminalCCSale(Loc, null, 20m, "term-1", "T-1");
            Assert.Equal(((int?)StatusID.ApprovedSale, "1111", "term-1"), (sale.status_id, sale.last_four, sale.terminal_id));
            Assert.Equal((int)StatusID.AuthOnlySale, client.RunTerminalCCAuthorize(Loc, null, 20m, "term-1", null).status_id);
            Assert.Equal((int)StatusID.Refunded, client.RunTerminalCCRefund(Loc, null, 5m, "term-1", null).status_id);
            // term-2 holds a card number that fails the Luhn check.
            Assert.Equal((int)StatusID.Declined, client.RunTerminalCCSale(Loc, null, 20m, "term-2", null).status_id);
            Assert.Equal(Loc, client.GetTerminal("term-2").location_id);
            // Filtering by location_id returns both terminals of Loc, in id order.
            Assert.Equal(new[] { "term-1", "term-2" }, client.GetTerminals(new Dictionary<string, string> { { "location_id", Loc } }).Select(t => t.id));
        }

        [Fact]
        public void QuickInvoicesWithFiles()
        {
            // The amount due is the sum of the item list: 10 + 15.5 = 25.5.
            var invoice = client.CreateQuickInvoice(Loc, new DateTime(2030, 1, 31), "INV-1", new Dictionary<string, decimal> { { "Parts", 10m }, { "Labour", 15.5m } });
            Assert.Equal(25.5m, invoice.amount_due);
            invoice.title = "INV-1 revised";
            invoice.item_list = new[] { new KeyValuePair<string, decimal>("Parts", 12m) };
            // Replacing the item list with a single line of 12 gives an amount due of 12, so the
            // update recomputes the total rather than keeping 25.5.
            Assert.Equal(12m, client.UpdateQuickInvoice(invoice).amount_due);
            Assert.Equal("INV-1 revised", client.GetQuickInvoice(invoice.id).title);
            Assert.Contains(client.GetQuickInvoices(new Dictionary<string, string> { { "title", "INV-1 revised" } }), q => q.id == invoice.id);
            // The add-file reply is untyped JSON, and the new file's id, which the delete needs,
            // sits under file.id.
            var file = (JObject)client.QuickInvoiceAddFile(invoice.id, new byte[] { 1, 2, 3 });
            Assert.True(client.QuickInvoiceDeleteFile(invoice.id, (string)file["file"]["id"]));
            Assert.True(client.DeleteQuickInvoice(invoice.id));
            Assert.Null(client.GetQuickInvoice(invoice.id));
        }

        [Fact]
        public void DeclinesRefusalsAndBadCredentialsAreReported()
        {
            // The replacement declines a card number that fails the Luhn check.
            Assert.Equal((int)StatusID.Declined, client.RunCCSale(Loc, 5m, "4111111111111112", "1230", null).status_id);
            // A request that the gateway refuses answers {"errors":{field:[messages]}}.
            Assert.Null(client.RunCCSale(Loc, 5m, Visa, "12/30", null));
            // A refusal surfaces as a null result, and LastErrors then holds only the refused
            // field, exp_date, whose value 12/30 is not in the four-digit form used elsewhere.
            Assert.Equal(new[] { "exp_date" }, client.LastErrors.Keys);
            // The shared Client keeps the wrong key only for the rest of this test.
            client.UserApiKey = "wrong";
            Assert.Null(client.GetContact("any"));
            // With a bad key the code is Unauthorized, and the single error entry is keyed by the
            // credential field.
            Assert.Equal(("Unauthorized", "user-api-key"), (client.LastErrorCode, client.LastErrors.Keys.Single()));
        }
    }
}
