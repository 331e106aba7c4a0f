// Strongly typed access to LocalizedStrings.resx (the designer file of the first commit was missing).
namespace CivilDataShortcut.Presentation {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class LocalizedStrings {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal LocalizedStrings() {
        }

        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("CivilDataShortcut.Presentation.LocalizedStrings", typeof(LocalizedStrings).Assembly);
                }
                return resourceMan;
            }
        }

        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        public static string DsResolveApplyTo_WndComment {
            get {
                return ResourceManager.GetString("DsResolveApplyTo_WndComment", resourceCulture);
            }
        }

        public static string DsResolveApplyTo_WndTitle {
            get {
                return ResourceManager.GetString("DsResolveApplyTo_WndTitle", resourceCulture);
            }
        }

        public static string DsResolveValidate_DestDirNotExists_ {
            get {
                return ResourceManager.GetString("DsResolveValidate_DestDirNotExists_", resourceCulture);
            }
        }

        public static string DsResolveValidate_DestFileNotExists_ {
            get {
                return ResourceManager.GetString("DsResolveValidate_DestFileNotExists_", resourceCulture);
            }
        }

        public static string DsResolveValidate_SourceNotExists_ {
            get {
                return ResourceManager.GetString("DsResolveValidate_SourceNotExists_", resourceCulture);
            }
        }

        public static string DsResolve_BrowseToSourceFile {
            get {
                return ResourceManager.GetString("DsResolve_BrowseToSourceFile", resourceCulture);
            }
        }

        public static string DsResolve_DifferentSourceNameWarn {
            get {
                return ResourceManager.GetString("DsResolve_DifferentSourceNameWarn", resourceCulture);
            }
        }

        public static string DsResolve_DifferentSourceNameWarnAsk {
            get {
                return ResourceManager.GetString("DsResolve_DifferentSourceNameWarnAsk", resourceCulture);
            }
        }

        public static string DsResolve_EditItemToolTip_0 {
            get {
                return ResourceManager.GetString("DsResolve_EditItemToolTip_0", resourceCulture);
            }
        }

        public static string DsResolve_ResolveDataShortcut {
            get {
                return ResourceManager.GetString("DsResolve_ResolveDataShortcut", resourceCulture);
            }
        }

        public static string DsResolve_ResolveDataShortcuts {
            get {
                return ResourceManager.GetString("DsResolve_ResolveDataShortcuts", resourceCulture);
            }
        }

        public static string DsResolve_UnresolvedDataShortcutsLeft_ContinueImport {
            get {
                return ResourceManager.GetString("DsResolve_UnresolvedDataShortcutsLeft_ContinueImport", resourceCulture);
            }
        }

        public static string FileNameTooLong {
            get {
                return ResourceManager.GetString("FileNameTooLong", resourceCulture);
            }
        }

        public static string PWError {
            get {
                return ResourceManager.GetString("PWError", resourceCulture);
            }
        }

        public static string RepairAllDsReferences {
            get {
                return ResourceManager.GetString("RepairAllDsReferences", resourceCulture);
            }
        }

        public static string RepairAllDsReferencesDescription {
            get {
                return ResourceManager.GetString("RepairAllDsReferencesDescription", resourceCulture);
            }
        }

        public static string SelectProjectToUseForDS {
            get {
                return ResourceManager.GetString("SelectProjectToUseForDS", resourceCulture);
            }
        }
    }
}
