namespace ProjectWiseBundleUI
{
    /// <summary>
    /// Orchestration Framework directories page specific setting: the install folder, kept in the bundle variable
    /// OF_INSTALLDIR (which the client bundle's detection fills with the installed folder).
    /// </summary>
    class OrchestrationFrameworkInstallDirectorySettings : ConfigurationPageSettings
    {
        public const string INSTALL_DIRECTORY_VARIABLE = "OF_INSTALLDIR";

        public OrchestrationFrameworkInstallDirectorySettings(string pageName)
        {
            PageName = pageName;
        }

        public string InstallDirectory
        {
            get
            {
                return WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable(INSTALL_DIRECTORY_VARIABLE));
            }
            set
            {
                WixInstallBA.WixInstallBA.SetupModel.SetStringVariable(INSTALL_DIRECTORY_VARIABLE, value);
                OnPropertyChanged("InstallDirectory");
            }
        }
    }
}
