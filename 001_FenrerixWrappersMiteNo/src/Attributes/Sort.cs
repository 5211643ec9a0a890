/*
 * Describes sorting through an Attributes object whose only member is id.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Attributes
{
    public class Sort
    {
        public Attributes attributes { get; set; }
    }
}
