/*
 * Describes a terminal with id, title and links; local_ip_address and port are object, so check
 * their runtime type.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Terminal
    {
        public string id { get; set; }
        public object local_ip_address { get; set; }
        public object port { get; set; }
        public string title { get; set; }
        public Links _links { get; set; }
    }
}
