/*
 * Exposes two install directories, backed by the InstallDirectory and InstallDirectory2 bundle
 * variables, as bindable properties. Getters read the variable and expand any embedded variables.
 * Setters validate the path, store only valid values back into the bundle, and set an error text.
 * Changes to bundle properties and changes to either error text both run ValidateDirectories,
 * which sets SameDirectoriesText when both paths are valid and resolve to the same folder. The
 * constructor subscribes to the static SetupModel event and to the instance's own PropertyChanged.
 */
using System;
using System.IO;
using WixInstallBA;
using WixInstallBA.LayoutUtil;

namespace ProjectWiseBundleUI {
    class InstallDirectorySettings : SetupPagesLib.InstallDirectorySettings {
        /// <summary>
        /// Tooltip backing fields, filled lazily from the current directory when empty.
        /// </summary>
        string m_installProgramFilesDirectoryTooltip;
        string m_installProgramFilesDirectoryTooltip2;
        string _invalidInstallProgramFilesDirectoryText2;
        string _sameDirectoriesText;
        /// <summary>
        /// Starts as true, so the second directory is configurable until the bundle reports
        /// otherwise.
        /// </summary>
        bool m_isInstallDirectory2Configurable = true;

        public InstallDirectorySettings() {
            WixInstallBA.WixInstallBA.SetupModel.BundlePropertyChanged += BundlePropertyChanged;
            PropertyChanged += HandlePropertyChanged;
        }

        void BundlePropertyChanged(object sender, string propertyName, string propertyValue) {
            switch (propertyName) {
                case "InstallDirectory":
                    ValidateDirectories();
                    break;
                case "InstallDirectory2":
                    // A change to InstallDirectory2 is expanded and sent through the setter, so it
                    // is validated and its error text refreshed. InstallDirectory only triggers
                    // the same-folder check.
                    InstallProgramFilesDirectory2 = WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(propertyValue);
                    ValidateDirectories();
                    break;
                case "IsInstallDirectory2Configurable":
                    // An empty value means configurable; any other value is read as a yes/no
                    // string.
                    IsInstallDirectory2Configurable = string.IsNullOrEmpty(propertyValue) ? true : StrValueInterpreter.YesNoToBool(propertyValue);
                    break;
                default:
                    break;
            }
        }

        private void HandlePropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) {

            switch (e.PropertyName) {
                // Validation reruns when either error text changes, because ValidateDirectories
                // only compares folders once both texts are empty.
                case "InvalidInstallProgramFilesDirectoryText":
                case "InvalidInstallProgramFilesDirectoryText2":
                    ValidateDirectories();
                    break;
                default:
                    break;
            }
        }

        public string InstallProgramFilesDirectory {
            get => WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("InstallDirectory"));
            set {
                // The tooltip records the typed value even when it is invalid. The bundle variable
                // changes only on a valid path, so the getter keeps returning the last valid
                // directory.
                InstallProgramFilesDirectoryTooltip = value;

                var validation = Utilities.ValidatePath(value);
                if (validation == PathValidation.Valid) {
                    InvalidInstallProgramFilesDirectoryText = string.Empty;
                    WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("InstallDirectory", value);
                } else {
                    InvalidInstallProgramFilesDirectoryText = Utilities.GetPathValidationMessage(validation);
                }
                OnPropertyChanged("InstallProgramFilesDirectory");
            }
        }

        public string InstallProgramFilesDirectoryTooltip {
            get {
                // When no tooltip has been set or it was cleared, the tooltip falls back to the
                // current expanded directory and caches it.
                if (string.IsNullOrEmpty(m_installProgramFilesDirectoryTooltip)) m_installProgramFilesDirectoryTooltip = InstallProgramFilesDirectory;
                return m_installProgramFilesDirectoryTooltip;
            }
            set {
                m_installProgramFilesDirectoryTooltip = value;
                OnPropertyChanged("InstallProgramFilesDirectoryTooltip");
            }
        }

        public string InstallProgramFilesDirectory2 {
            get => WixInstallBA.WixInstallBA.SetupModel.ExpandStringVariables(WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("InstallDirectory2"));
            set {
                // This mirrors the first directory's setter: the tooltip always takes the value,
                // but the bundle variable is written only when the path is valid.
                InstallProgramFilesDirectoryTooltip2 = value;

                var validation = Utilities.ValidatePath(value);
                if (validation == PathValidation.Valid) {
                    InvalidInstallProgramFilesDirectoryText2 = string.Empty;
                    WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("InstallDirectory2", value);
                } else {
                    InvalidInstallProgramFilesDirectoryText2 = Utilities.GetPathValidationMessage(validation);
                }
                OnPropertyChanged("InstallProgramFilesDirectory2");
            }
        }

        public string InstallProgramFilesDirectoryTooltip2 {
            get {
                if (string.IsNullOrEmpty(m_installProgramFilesDirectoryTooltip2)) m_installProgramFilesDirectoryTooltip2 = InstallProgramFilesDirectory2;
                return m_installProgramFilesDirectoryTooltip2;
            }
            set {
                m_installProgramFilesDirectoryTooltip2 = value;
                OnPropertyChanged("InstallProgramFilesDirectoryTooltip2");
            }
        }

        public string InvalidInstallProgramFilesDirectoryText2 {
            get => _invalidInstallProgramFilesDirectoryText2;
            set {
                _invalidInstallProgramFilesDirectoryText2 = value;
                OnPropertyChanged("InvalidInstallProgramFilesDirectoryText2");
            }
        }

        public bool IsInstallDirectory2Configurable {
            get => m_isInstallDirectory2Configurable;
            set {
                m_isInstallDirectory2Configurable = value;
                OnPropertyChanged("IsInstallDirectory2Configurable");
            }
        }

        public string SameDirectoriesText {
            get => _sameDirectoriesText;
            set {
                _sameDirectoriesText = value;
                OnPropertyChanged("SameDirectoriesText");
            }
        }

        #region Private methods

        private void ValidateDirectories() {
            if (string.IsNullOrEmpty(InvalidInstallProgramFilesDirectoryText) && string.IsNullOrEmpty(InvalidInstallProgramFilesDirectoryText2)) {
                try {
                    // GetFullPath normalizes both paths and the trailing separator is trimmed, so
                    // "C:\App\" and "c:\app" compare equal under the case-insensitive check.
                    string strInstallDirectory1 = Path.GetFullPath(InstallProgramFilesDirectory).TrimEnd(Path.DirectorySeparatorChar);
                    string strInstallDirectory2 = Path.GetFullPath(InstallProgramFilesDirectory2).TrimEnd(Path.DirectorySeparatorChar);

                    if (string.Equals(strInstallDirectory1, strInstallDirectory2, StringComparison.InvariantCultureIgnoreCase)) {
                        SameDirectoriesText = Properties.Resources.SameDirectories_Text;
                    } else {
                        SameDirectoriesText = string.Empty;
                    }
                } catch {
                    SameDirectoriesText = string.Empty;
                }
            } else {
                SameDirectoriesText = string.Empty;
            }
        }
        #endregion
    }
}
