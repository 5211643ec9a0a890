/*
 * Envelope for a list of Location items, with meta for pagination and sort and an Errors map.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Attributes;
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Endpoints
{
    public class LocationsResp
    {
        public List<Location> locations { get; set; }
        public Meta meta { get; set; }
        public Errors errors { get; set; }
    }
}
