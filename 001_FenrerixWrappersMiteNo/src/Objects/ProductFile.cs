/*
 * Describes a file product with its byte allowances, costs, credential, allowed extensions and
 * audit fields.
 */
using Fenrerix.Wrappers.MiteNo.Attributes;
using Fenrerix.Wrappers.MiteNo.Endpoints;

namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class ProductFile
    {
        /// <summary>
        /// Byte sizes are int, capping them at int.MaxValue, while increment_cost and monthly_fee
        /// are strings that need parsing before any arithmetic.
        /// </summary>
        public int free_bytes { get; set; }
        public int byte_increment { get; set; }
        public string increment_cost { get; set; }
        public string monthly_fee { get; set; }
        public int max_file_size_bytes { get; set; }
        public string id { get; set; }
        public string title { get; set; }
        public string product_file_credential_id { get; set; }
        public object container { get; set; }
        public object file_ext_allowed { get; set; }
        public string created_user_id { get; set; }
        public string modified_user_id { get; set; }
        public int created_ts { get; set; }
        public int modified_ts { get; set; }
        public int active { get; set; }
        public Links _links { get; set; }
    }
}
