/*
 * Wraps the self link of a resource, which carries its href.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Attributes
{
    public class Links
    {
        public Self self { get; set; }
    }
}
