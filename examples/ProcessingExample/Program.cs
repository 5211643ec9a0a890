// Example: the host's part of card processing, in the Acumatica host stand-in (stubs/Acumatica), against a running
// gateway replacement (stubs/Gateways). It creates a processing center of the plug-in, keeps a card at the gateway
// through the plug-in, then runs an authorization, a capture of it and a void of the capture, printing each result:
// ProcessingExample.exe <cardconnect|fenrerix> <gateway-root-url> <authorize-amount> <capture-amount> [card-number MMyy]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.CA;

namespace ProcessingExample
{
    static class Program
    {
        static int Main(string[] args)
        {
            // Maps each command-line key to the plug-in's type name and to a function that builds
            // that plug-in's center settings from the gateway root URL.
            var plugins = new Dictionary<string, (string Type, Func<string, (string, string)[]> Settings)>
            {
                ["cardconnect"] = ("IxdeVo.CCProcessing.V2.CardConnectProcessingPlugin", url => new[]
                    { ("MerchantId", "800000000001"), ("UserName", "testuser"), ("Password", "testpass"), ("CardConURL", url + "/cardconnect/rest"), ("BoltURL", url + "/bolt/api") }),
                ["fenrerix"] = ("IxdeVo.CCProcessing.FenrerixConnect.FenrerixConnectProcessingPlugin", url => new[]
                    { ("ApiUrl", url + "/fenrerix/api"), ("LocationID", "loc-1"), ("DevID", "dev-1"), ("UserID", "user-1"), ("UserApiKey", "api-key-1") }),
            };
            // The key is lowered first, so "CardConnect" also matches; an unknown key or too few
            // arguments shows usage and exits with 2.
            if (args.Length < 4 || !plugins.TryGetValue(args[0].ToLowerInvariant(), out var plugin))
            {
                Console.WriteLine("usage: ProcessingExample.exe <cardconnect|fenrerix> <gateway-root-url> <authorize-amount> <capture-amount> [card-number MMyy]");
                return 2;
            }
            ServicePointManager.DefaultConnectionLimit = 100; // the CardConnect client leaves its responses open
            // Trimming the trailing slash keeps url + "/cardconnect/rest" free of a double slash.
            string url = args[1].TrimEnd('/'), cardNumber = args.Length > 4 ? args[4] : "4111111111111111";
            // Invariant culture makes "12.50" parse the same under any system locale.
            decimal authorize = decimal.Parse(args[2], CultureInfo.InvariantCulture), capture = decimal.Parse(args[3], CultureInfo.InvariantCulture);
            // The default "1230" parses as 1 December 2030.
            DateTime expiry = DateTime.ParseExact(args.Length > 5 ? args[5] : "1230", "MMyy", CultureInfo.InvariantCulture);

            // Processing Centers: a new center of the plug-in; its settings come from the plug-in, the user fills them in.
            var centers = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            // The inserted row is made Current so that the Details view below lists this center's
            // rows.
            centers.ProcessingCenter.Current = centers.ProcessingCenter.Insert(new CCProcessingCenter { ProcessingCenterID = "EXAMPLE", ProcessingTypeName = plugin.Type });
            foreach (var (id, value) in plugin.Settings(url))
            {
                // First throws if the center has no detail with this id, so every id in the
                // plug-in's list must exist as a detail row.
                CCProcessingCenterDetail detail = centers.Details.Select().RowCast<CCProcessingCenterDetail>().First(d => d.DetailID == id);
                detail.Value = value;
                centers.Details.Update(detail);
            }
            centers.Actions.PressSave();

            // What the host hands the plug-in: the center's settings, and a processor for each operation.
            List<SettingsValue> settings = centers.Details.Select().RowCast<CCProcessingCenterDetail>().Select(d => new SettingsValue { DetailID = d.DetailID, Value = d.Value }).ToList();
            // The type is looked up in the assembly that holds DalreLia.Licensing; a name not
            // found there yields null and the activation fails.
            var instance = (ICCProcessingPlugin)Activator.CreateInstance(typeof(DalreLia.Licensing).Assembly.GetType(plugin.Type));
            // Settings the plug-in marks as needing encryption are printed as "****".
            var secret = new HashSet<string>(instance.ExportSettings().Where(s => s.IsEncryptionRequired).Select(s => s.DetailID));
            Console.WriteLine($"Center EXAMPLE: {plugin.Type}; {string.Join(", ", settings.Select(s => s.DetailID + "=" + (secret.Contains(s.DetailID) ? "****" : s.Value)))}");
            instance.TestCredentials(settings);

            var profiles = instance.CreateProcessor<ICCProfileProcessor>(settings);
            var customer = new CustomerData { CustomerCD = "EXAMPLE", CustomerName = "Pat Sample", Email = "pat@example.com" };
            // The customer profile is created first because its id is needed to create the payment
            // profile.
            customer.CustomerProfileID = profiles.CreateCustomerProfile(customer);
            var card = new CreditCardData { CardNumber = cardNumber, CardExpirationDate = expiry, AddressData = new AddressData { FirstName = "Pat", LastName = "Sample" } };
            string account = profiles.CreatePaymentProfile(customer.CustomerProfileID, card);
            if (string.IsNullOrEmpty(account))
            {
                // Math.Max keeps Substring valid for numbers shorter than four digits.
                Console.WriteLine($"Card ...{cardNumber.Substring(Math.Max(0, cardNumber.Length - 4))} was not kept by the gateway.");
                return 1;
            }
            card.PaymentProfileID = account;
            Console.WriteLine($"Card kept: customer profile {customer.CustomerProfileID}, payment profile {card.PaymentProfileID}");

            var transactions = instance.CreateProcessor<ICCTransactionProcessor>(settings);
            var status = instance.CreateProcessor<ICCTranStatusGetter>(settings);
            // Each call gets a new TranUID; orig links a capture or void to the earlier
            // transaction number.
            ProcessingResult Run(string name, CCTranType type, decimal amount, string orig)
            {
                var result = transactions.DoTransaction(new ProcessingInput
                {
                    TranType = type, Amount = amount, CuryID = "USD", TranUID = Guid.NewGuid(), OrigTranID = orig, CardData = card, CustomerData = customer,
                    DocumentData = new DocumentData { DocType = "PMT", DocRefNbr = "EXAMPLE", DocumentDetails = new List<DocumentDetailData>() },
                });
                Console.WriteLine($"{name} {amount:0.00}: {result.ResponseCode} {status.GetTranStatus(result)}, transaction {result.TransactionNumber}, auth code {result.AuthorizationNbr}, {result.ResponseText}");
                return result;
            }
            var auth = Run("Authorize", CCTranType.AuthorizeOnly, authorize, null);
            // Capture refers to the authorization and void refers to the capture, so each step
            // needs the one before it. All three run even if an earlier one is refused.
            var captured = Run("Capture", CCTranType.PriorAuthorizedCapture, capture, auth.TransactionNumber);
            var voided = Run("Void", CCTranType.Void, capture, captured.TransactionNumber);
            // Exits with 0 only when all three transactions report Approved.
            return new[] { auth, captured, voided }.All(r => status.GetTranStatus(r) == CCTranStatus.Approved) ? 0 : 1;
        }
    }
}
