/*
 * Three settings numbered 0 to 2, each mapped to a string by DefaultMailSenderHelper.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum DefaultMailSenderSetting
    {
        AlwaysUseBentleyDomain = 0,
        AlwaysUseCompanyDomain,
        CheckBeforeSetting
    }
}
