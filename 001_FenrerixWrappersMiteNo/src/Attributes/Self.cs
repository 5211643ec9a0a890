/*
 * Carries one href string, reached through Links.self on each resource.
 */
namespace Fenrerix.Wrappers.MiteNo.Attributes
{
    public class Self
    {
        public string href { get; set; }
    }
}
