/*
 * Drives each plug-in's hosted forms end to end. A test gets form data from a processor built by
 * Host and posts it, with typed card fields, to the token page served by the shared TokenPages
 * fixture. It then reads the outcome back through the same plug-in: create-form tests check the
 * stored payment profile, and payment-form tests parse the page's response and fetch the
 * transaction it names.
 */
using System;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Common;
using PX.Data;
using PX.Objects.AR;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// P5, P6 and H: the hosted form data of each plug-in's processors (centers of Host, on the gateway replacement),
    /// the token page driven over HTTP with that data, then the plug-in's next step on the result.
    /// </summary>
    public class TokenPageTests : IClassFixture<TokenPages>
    {
        const string CardConnectPage = "CardConnectToken.aspx", FenrerixPage = "FenrerixConnectToken.aspx";
        /// <summary>
        /// Static initializers run once when the class is first used, so both centers are saved
        /// before any test runs and all tests share them; the CardConnect center gets an extra
        /// Verify detail row.
        /// </summary>
        static readonly string CardConnect = Host.CardConnectCenter("TPCC", "testpass", ("Verify", "True")), Fenrerix = Host.FenrerixCenter("TPFX");
        readonly TokenPages pages;

        /// <summary>
        /// xUnit builds one TokenPages per test class and hands every test the same instance, so
        /// the page server starts only once.
        /// </summary>
        public TokenPageTests(TokenPages pages) { this.pages = pages; }

        /// <summary>The payment form of a new customer's saved payment; the host hands the processor its connector page.</summary>
        HostedFormData PaymentForm(string center, decimal amount, out ProcessingInput input)
        {
            var customers = PXGraph.CreateInstance<CustomerMaint>();
            var customer = customers.CurrentCustomer.Insert(new Customer { AcctCD = "TP" + center, AcctName = "Pat Sample" });
            customers.Actions.PressSave();
            var payments = PXGraph.CreateInstance<ARPaymentEntry>();
            var payment = payments.Document.Insert(new ARPayment { DocType = ARDocType.Payment, CustomerID = customer.BAccountID, PaymentMethodID = "VISA", ProcessingCenterID = center });
            payments.Actions.PressSave();
            // The out input keeps the TranUID so the test can match it against the fetched
            // transaction.
            input = new ProcessingInput
            {
                TranType = CCTranType.AuthorizeAndCapture, Amount = amount, CuryID = "USD", TranUID = Guid.NewGuid(),
                DocumentData = new DocumentData { DocType = payment.DocType, DocRefNbr = payment.RefNbr }
            };
            // The connector page URL reaches the processor through this context slot. It points at
            // the served PaymentConnector.html only for this call and is cleared in finally even
            // if the call throws.
            PXContext.SetSlot<string>("GetPaymentConnectorUrl", pages.Url("PaymentConnector.html"));
            try { return Host.Processor<ICCHostedPaymentFormProcessor>(center).GetDataForPaymentForm(input); }
            finally { PXContext.SetSlot<string>("GetPaymentConnectorUrl", null); }
        }

        /// <summary>The create form of a new customer profile (no web request here, so its Url is empty: the page is named).</summary>
        HostedFormData CreateForm(string center, out CustomerData customer)
        {
            customer = new CustomerData { CustomerCD = "TP" + center + "P", CustomerName = "Pat Sample", Email = "pat@example.com" };
            // The new profile ID is stored on customer before the create form is requested, and it
            // is used later to list the saved cards.
            customer.CustomerProfileID = Host.Processor<ICCProfileProcessor>(center).CreateCustomerProfile(customer);
            return Host.Processor<ICCHostedFormProcessor>(center).GetDataForCreateForm(customer);
        }

        [Fact]
        public void CardConnectProfileFormStoresTheCardInTheCustomerProfile()
        {
            var form = CreateForm(CardConnect, out var customer);
            // The first post is refused with an "Invalid card" message; the second post adds a
            // CVV, and its card is the one expected in the profile.
            var refused = pages.Post(pages.Url(CardConnectPage), form.Parameters, form.Token, ("card", "4111111111111112"), ("ExpMo", "12"), ("ExpYr", "2029"));
            Assert.Equal("Invalid card", TokenPages.Message(refused));
            pages.Post(pages.Url(CardConnectPage), form.Parameters, form.Token, ("card", "4111111111111111"), ("ExpMo", "12"), ("ExpYr", "2029"), ("cvv", "123"));

            var card = Host.Processor<ICCProfileProcessor>(CardConnect).GetAllPaymentProfiles(customer.CustomerProfileID).Single();
            // The single saved card is expected under the profile ID plus "~2", with last four
            // digits 1111 and an expiration date on the first day of the month, 2029-12-01.
            Assert.Equal((customer.CustomerProfileID + "~2", "1111", new DateTime(2029, 12, 1)), (card.PaymentProfileID, card.CardNumber, card.CardExpirationDate));
        }

        [Fact]
        public void CardConnectPaymentFormChargesTheCardAndAnswersTheParser()
        {
            var form = PaymentForm(CardConnect, 12.5m, out var input);
            Assert.Equal(pages.Url(CardConnectPage), form.Url);
            var page = pages.Post(form.Url, form.Parameters, form.Token, ("card", "4111111111111111"), ("ExpMo", "12"), ("ExpYr", "2029"));
            // Response pulls the hidden response field out of the returned page, and the parser
            // turns it into the gateway's transaction ID.
            var tranId = Host.Processor<ICCHostedPaymentFormResponseParser>(CardConnect).Parse(TokenPages.Response(page)).TranID;

            var tran = Host.Processor<ICCTransactionGetter>(CardConnect).GetTransaction(tranId);
            Assert.Equal((12.5m, CCTranStatus.Approved, CCTranType.AuthorizeAndCapture, input.TranUID), (tran.Amount, tran.TranStatus, tran.TranType, tran.TranUID));
            // The charge is tied to the form's profile parameter with the same "~2" suffix that a
            // saved card gets.
            Assert.Equal(form.Parameters["profile"] + "~2", tran.PaymentId);
        }

        [Fact]
        public void FenrerixProfileFormStoresTheCardInAVaultOfTheContact()
        {
            var form = CreateForm(Fenrerix, out var customer);
            var refused = pages.Post(pages.Url(FenrerixPage), form.Parameters, form.Token, ("card", ""), ("ExpMo", "12"), ("ExpYr", "2029"));
            Assert.Equal("The account number is required.", TokenPages.Message(refused));
            pages.Post(pages.Url(FenrerixPage), form.Parameters, form.Token, ("card", "4111111111111111"), ("ExpMo", "12"), ("ExpYr", "2029"));

            var card = Host.Processor<ICCProfileProcessor>(Fenrerix).GetAllPaymentProfiles(customer.CustomerProfileID).Single();
            Assert.Equal(("1111", new DateTime(2029, 12, 1)), (card.CardNumber, card.CardExpirationDate));
        }

        [Fact]
        public void FenrerixPaymentFormChargesTheCardAndAnswersTheParser()
        {
            var form = PaymentForm(Fenrerix, 7.25m, out var input);
            Assert.Equal(pages.Url(FenrerixPage), form.Url);
            // Over the location's limit the gateway fails the charge: the page shows its message and posts nothing.
            var over = pages.Post(form.Url, form.Parameters, form.Token, ("Amount", "20000.00"), ("card", "4111111111111111"), ("ExpMo", "12"), ("ExpYr", "2029"));
            // A failed charge leaves no response field, so Response is null and Message carries
            // the failure text.
            Assert.Equal((null, "Failed: the amount is over the location's limit of 10000.00."), (TokenPages.Response(over), TokenPages.Message(over)));
            var page = pages.Post(form.Url, form.Parameters, form.Token, ("card", "4111111111111111"), ("ExpMo", "12"), ("ExpYr", "2029"));
            var tranId = Host.Processor<ICCHostedPaymentFormResponseParser>(Fenrerix).Parse(TokenPages.Response(page)).TranID;

            var tran = Host.Processor<ICCTransactionGetter>(Fenrerix).GetTransaction(tranId);
            Assert.Equal((7.25m, CCTranStatus.Approved, CCTranType.AuthorizeAndCapture, input.TranUID), (tran.Amount, tran.TranStatus, tran.TranType, tran.TranUID));
            // The transaction's customer is the contact that was passed to the page in the form's
            // ContactID parameter.
            Assert.Equal(form.Parameters["ContactID"], tran.CustomerId);
        }
    }
}
