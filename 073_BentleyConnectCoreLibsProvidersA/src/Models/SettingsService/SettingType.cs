namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.SettingsService
{
    /// <summary>
    /// Setting type
    /// </summary>
    public enum SettingType
    {
        /// <summary>
        /// Long term secure data
        /// </summary>
        Configuration,
        /// <summary>
        /// Short term settings data
        /// </summary>
        Setting
    }
}
