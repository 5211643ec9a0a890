/*
 * A tag tied to a location by location_id, with a title, int timestamps and its own links.
 */
namespace Fenrerix.Wrappers.MiteNo.Attributes
{
    public class Tag
    {
        public string id { get; set; }
        public string location_id { get; set; }
        public string title { get; set; }
        public int created_ts { get; set; }
        public int modified_ts { get; set; }
        public Links _links { get; set; }
    }
}
