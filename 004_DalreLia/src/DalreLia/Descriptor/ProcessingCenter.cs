namespace DalreLia.Descriptor
{
    /// <summary>Setting keys and their descriptions for the Fenrerix Connect processing center.</summary>
    public class FenrerixConnectConstants
    {
        /// <summary>
        /// The key values are stored with each processing center's settings, so renaming one
        /// orphans saved values.
        /// </summary>
        public const string ApiUrl = "ApiUrl";
        public const string DeveloperID = "DevID";
        public const string UserID = "UserID";
        public const string UserApiKey = "UserApiKey";
        public const string LocationID = "LocationID";
        public class Descriptions
        {
            public const string ApiUrl = "Fenrerix API Url";
            public const string DeveloperID = "Developer ID";
            public const string UserID = "User ID";
            public const string UserApiKey = "User Api Key";
            public const string LocationID = "Location ID";
        }
    }

    /// <summary>Setting keys and their descriptions for the Fenrerix Core processing center.</summary>
    public class FenrerixCoreConstants
    {
        /// <summary>
        /// Shares the "ApiUrl" key string with FenrerixConnectConstants; each set is kept per
        /// processing center.
        /// </summary>
        public const string ApiUrl = "ApiUrl";
        public const string MerchantID = "MerchantID";
        public const string MerchantKey = "MerchantKey";
        /// <summary>
        /// These two key strings are stored as they stand; changing them loses any values already
        /// saved under them.
        /// </summary>
        public const string ClientID = "YOUR_CLIENT_ID";
        public const string ClientSecret = "YOUR_CLIENT_SECRET";
        public class Descriptions
        {
            public const string ApiUrl = "Fenrerix Core API Url";
            public const string MerchantID = "Merchant ID";
            public const string MerchantKey = "Merchant Key";
            public const string ClientID = "Client ID";
            public const string ClientSecret = "Client Secret";
        }
    }
}
