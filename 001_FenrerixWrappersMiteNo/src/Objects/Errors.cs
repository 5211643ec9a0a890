/*
 * Maps each string key to its list of messages, with case-sensitive key lookup.
 */
using System.Collections.Generic;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class Errors : Dictionary<string, List<string>>
    {
    }
}
