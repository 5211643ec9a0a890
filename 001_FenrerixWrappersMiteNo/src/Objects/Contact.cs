/*
 * Holds a contact's id, location id and name as four plain settable strings.
 */
namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Contact
    {
        public string id { get; set; }
        public string location_id { get; set; }
        public string first_name { get; set; }
        public string last_name { get; set; }
    }
}
