/*
 * Envelope for a list of AccountVault items, with meta for pagination and sort and an Errors map.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Attributes;
using Fenrerix.Wrappers.MiteNo.Constant;
using Fenrerix.Wrappers.MiteNo.Endpoints;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class AccountVaultsResp
    {
        public List<AccountVault> accountvaults { get; set; }
        public Meta meta { get; set; }
        public Errors errors { get; set; }
    }
}
