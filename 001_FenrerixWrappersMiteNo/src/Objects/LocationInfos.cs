/*
 * Wraps a list of Locationinfo items together with the meta section for paging and sorting.
 */
using System.Collections.Generic;
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class LocationInfos
    {
        public List<Locationinfo> locationinfos { get; set; }
        public Meta meta { get; set; }
    }
}
