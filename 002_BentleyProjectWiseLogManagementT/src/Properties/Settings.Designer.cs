namespace Bentley.ProjectWise.LogManagementTool.Properties
{
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>Folder under the user's temp folder where log files are copied while they are zipped.</summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("LogManagementTool")]
        public string TempFolder
        {
            get { return ((string)(this["TempFolder"])); }
            set { this["TempFolder"] = value; }
        }

        /// <summary>Folder that holds the logging configuration XML files (environment variables are expanded).</summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("config")]
        public string LogConfigFolder
        {
            get { return ((string)(this["LogConfigFolder"])); }
            set { this["LogConfigFolder"] = value; }
        }
    }
}
