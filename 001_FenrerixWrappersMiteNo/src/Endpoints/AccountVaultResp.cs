/*
 * Envelope pairing one AccountVault with an Errors map for the same call.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class AccountVaultResp
    {
        public AccountVault accountvault { get; set; }
        public Errors errors { get; set; }
    }
}
