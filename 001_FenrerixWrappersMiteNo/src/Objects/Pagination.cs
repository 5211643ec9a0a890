namespace Fenrerix.Wrappers.MiteNo.Objects
{
    /// <summary>
    /// The paging part of a list reply's meta; no caller reads its fields.
    /// </summary>
    public class Pagination
    {
    }
}
