// Stand-in for the maker's installer-pages library (SetupPagesLib): the view model base of an install-folder page.
using WixInstallBA;

namespace SetupPagesLib
{
    public class InstallDirectorySettings : SetupNotifyPropertyChanged
    {
        string m_invalidInstallProgramFilesDirectoryText = string.Empty;

        /// <summary>Why the install folder is not valid; empty while it is.</summary>
        public string InvalidInstallProgramFilesDirectoryText
        {
            get => m_invalidInstallProgramFilesDirectoryText;
            set
            {
                m_invalidInstallProgramFilesDirectoryText = value;
                OnPropertyChanged("InvalidInstallProgramFilesDirectoryText");
            }
        }
    }
}
