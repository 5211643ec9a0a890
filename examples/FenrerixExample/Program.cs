// Example: a card sale through 001's Fenrerix client, e.g. against the gateway replacement (stubs/Gateways):
// FenrerixExample.exe <api-url> <card-number> <MMyy> <amount> [developer-id user-id user-api-key location-id]
using System;
using System.Linq;
using Fenrerix.Wrappers.MiteNo;
using static Fenrerix.Wrappers.MiteNo.Constant.Enums;

namespace FenrerixExample
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 4)
            {
                Console.WriteLine("usage: FenrerixExample.exe <api-url> <card-number> <MMyy> <amount> [developer-id user-id user-api-key location-id]");
                // Exit codes are 2 for usage, 1 for a refusal or an unapproved sale, and 0 for an
                // approved sale.
                return 2;
            }
            // Fills in the optional trailing arguments. With six arguments, Arg(5) is args[5] and
            // Arg(6) falls back to "api-key-1".
            string Arg(int i, string fallback) => args.Length > i ? args[i] : fallback;
            var client = new Client
            {
                URL = args[0], DeveloperID = Arg(4, "dev-1"), UserID = Arg(5, "user-1"), UserApiKey = Arg(6, "api-key-1"), LocationID = Arg(7, "loc-1")
            };
            // Is null when the call fails, the list is missing or no location has the client's id;
            // the next line then prints an empty list.
            var terminals = client.GetLocationInfo()?.locationinfos?.FirstOrDefault(l => l.id == client.LocationID)?.terminals;
            Console.WriteLine($"Location {client.LocationID}, terminals: {string.Join(", ", terminals?.Select(t => $"{t.id} ({t.title})") ?? new string[0])}");
            // The amount is parsed with the current culture. A fresh Guid in "N" form (32 hex
            // digits) is passed on each run.
            var sale = client.RunCCSale(client.LocationID, decimal.Parse(args[3]), args[1], args[2], Guid.NewGuid().ToString("N"));
            if (sale == null)
            {
                // The per-field error map is preferred; if it is null, only LastErrorMessage is
                // shown.
                Console.WriteLine($"Refused ({client.LastErrorCode}): {string.Join("; ", client.LastErrors?.Select(e => $"{e.Key}: {string.Join(" ", e.Value)}") ?? new[] { client.LastErrorMessage })}");
                return 1;
            }
            // A null status is printed as the StatusID with value 0.
            Console.WriteLine($"Sale {sale.id}: {(StatusID)(sale.status_id ?? 0)}, {sale.response_message}, auth code {sale.auth_code}, {sale.transaction_amount} on {sale.account_type} ...{sale.last_four}");
            return sale.status_id == (int)StatusID.ApprovedSale ? 0 : 1;
        }
    }
}
