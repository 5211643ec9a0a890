/*
 * Groups the pagination and sort details that several response envelopes carry as meta.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Attributes
{
    public class Meta
    {
        public Pagination pagination { get; set; }
        public Sort sort { get; set; }
    }
}
