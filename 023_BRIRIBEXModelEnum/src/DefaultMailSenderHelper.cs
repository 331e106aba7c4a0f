/*
 * Maps each mail sender setting to a string equal to its member name.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Model.Enum
{
    public static class DefaultMailSenderHelper
    {
        #region Properties

        /// <summary>
        /// The getter returns one shared mutable dictionary, so any entry changed through it
        /// affects every later reader.
        /// </summary>
        public static Dictionary<DefaultMailSenderSetting, string> Settings { get; } =
            new Dictionary<DefaultMailSenderSetting, string>
            {
                {DefaultMailSenderSetting.AlwaysUseBentleyDomain, "AlwaysUseBentleyDomain"},
                {DefaultMailSenderSetting.AlwaysUseCompanyDomain, "AlwaysUseCompanyDomain"},
                {DefaultMailSenderSetting.CheckBeforeSetting, "CheckBeforeSetting"}
            };

        #endregion
    }
}
