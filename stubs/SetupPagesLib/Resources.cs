// Stand-in for the maker's installer-pages library (SetupPagesLib): the page texts that built code reads.
namespace SetupPagesLib.Properties
{
    /// <summary>
    /// Each text here is fixed English, whatever the culture, where a generated
    /// Properties.Resources class would look it up through its ResourceManager.
    /// </summary>
    public static class Resources
    {
        public static string AcceptCheckBoxCompanionApp_Title => "I accept the {<Link Name=\"License Agreement\"/>} of the companion application.";
        public static string ActionButtonName_Layout => "Download";
        public static string ActionButtonToolTip_Layout => "Download the packages to the layout folder";
        public static string ActionButtonToolTip_Modify => "Go to the next page to change the installed features";
        public static string ActionButtonName_Repair => "Repair";
        public static string ActionButtonToolTip_Repair => "Repair the installed features";
        public static string ActionButtonName_Uninstall => "Uninstall";
        public static string ActionButtonToolTip_Uninstall => "Uninstall the installed features";
        public static string ErrorText_InvalidPath => "The path is not valid.";
        public static string FeatureDescription_DownloadSize => "Download size: {0}";
        public static string FeatureDescription_Size => "Size: {0}";
        public static string FeatureDescription_State => "State: {0}";
        public static string NextButton_NextPageToolTip => "Go to the next page";
        public static string NextButton_Title => "Next";
    }
}
