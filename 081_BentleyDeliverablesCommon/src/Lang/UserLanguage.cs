using System.Globalization;
using System.Threading;
using Bentley.Deliverables.Common.Logging;
using Bentley.Deliverables.Common.Properties;

namespace Bentley.Deliverables.Common.Lang
{
    /// <summary>
    /// Used for language references for static .net from biMStation's locale settings.
    /// </summary>
    public static class UserLanguage
    {
        /// <summary>
        /// User Language to be used for localization
        /// </summary>
        public static CultureInfo UICulture
        {
            get => s_culture ?? CultureInfo.InstalledUICulture;
            set
            {
                Logger.Information($"Setting user language to {value?.Name}");
                Resources.Culture = s_culture = value;
            }
        }

        /// <summary>
        /// Gets/Sets current UI language using language name.
        /// </summary>
        public static CultureInfo SetLanguage(string userLanguage)
        {
            CultureInfo currentCulture = Thread.CurrentThread.CurrentCulture;

            CultureInfo culture = CultureInfo.CreateSpecificCulture(userLanguage);
            CultureInfo selectedCulture = currentCulture.TwoLetterISOLanguageName == culture?.TwoLetterISOLanguageName ? currentCulture : culture;
            if (selectedCulture != null)
            {
                UICulture = selectedCulture;
            }

            return UICulture;
        }

#pragma warning disable CC0079 // Replace field by property - issue would manifest only when tool runs.
        private static CultureInfo s_culture;
#pragma warning restore CC0079
    }
}
