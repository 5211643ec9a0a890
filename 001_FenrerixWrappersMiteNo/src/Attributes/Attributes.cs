/*
 * Holds a single id string; Sort uses it as its attributes payload.
 */
using Fenrerix.Wrappers.MiteNo.Objects;

namespace Fenrerix.Wrappers.MiteNo.Attributes
{
    public class Attributes
    {
        public string id { get; set; }
    }
}
