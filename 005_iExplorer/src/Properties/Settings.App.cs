namespace iExplorer.Properties
{
    // The settings the application's start and web API client read (part 3).
    internal sealed partial class Settings
    {
        /// <summary>
        /// Where the vendor's web API is (sessions, registration activation, release notes);
        /// on this machine a local server.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8765/")]
        public string WebApiBaseUrl
        {
            get { return ((string)(this["WebApiBaseUrl"])); }
            set { this["WebApiBaseUrl"] = value; }
        }
    }
}
