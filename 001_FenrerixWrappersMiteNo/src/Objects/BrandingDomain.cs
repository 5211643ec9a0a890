/*
 * Describes a branding domain: its url, the contact signup, registration and login switches, the
 * fields asked at registration, and the colours, logos, text, script and styles used to theme it.
 */
namespace Fenrerix.Wrappers.MiteNo.Objects
{
    public class BrandingDomain
    {
        public bool allow_contact_signup { get; set; }
        public bool allow_contact_registration { get; set; }
        public bool allow_contact_login { get; set; }
        public System.Collections.Generic.List<string> registration_fields { get; set; }
        public string id { get; set; }
        public string url { get; set; }
        public string title { get; set; }
        /// <summary>
        /// Properties typed object take whatever value the payload holds, so readers must check the
        /// runtime type before using one; only the string-typed members can be read directly.
        /// </summary>
        public object logo { get; set; }
        public object company_name { get; set; }
        public object support_email { get; set; }
        public string created_user_id { get; set; }
        /// <summary>
        /// created and modified are kept as strings, not the int timestamps other classes use, so
        /// comparing them needs parsing.
        /// </summary>
        public string created { get; set; }
        public string modified_user_id { get; set; }
        public string modified { get; set; }
        public object nav_color { get; set; }
        public string nav_logo { get; set; }
        public object fav_icon { get; set; }
        public object button_primary_color { get; set; }
        public object logo_background_color { get; set; }
        public object icon_background_color { get; set; }
        public object menu_text_background_color { get; set; }
        public string menu_text_color { get; set; }
        public object right_menu_background_color { get; set; }
        public object right_menu_text_color { get; set; }
        public object button_primary_text_color { get; set; }
        public string help_text { get; set; }
        public object email_reply_to { get; set; }
        public object custom_javascript { get; set; }
        public string custom_theme { get; set; }
        public string custom_css { get; set; }
    }
}
