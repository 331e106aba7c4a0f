// Strongly typed access to LocalizedStrings.resx (the designer file of the first commit was missing).
namespace CivilDataShortcut {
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
                    resourceMan = new global::System.Resources.ResourceManager("CivilDataShortcut.LocalizedStrings", typeof(LocalizedStrings).Assembly);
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

        public static string AlreadyExistProject {
            get {
                return ResourceManager.GetString("AlreadyExistProject", resourceCulture);
            }
        }

        public static string DSProject {
            get {
                return ResourceManager.GetString("DSProject", resourceCulture);
            }
        }

        public static string Export {
            get {
                return ResourceManager.GetString("Export", resourceCulture);
            }
        }

        public static string ExportProjectDescription {
            get {
                return ResourceManager.GetString("ExportProjectDescription", resourceCulture);
            }
        }

        public static string Import {
            get {
                return ResourceManager.GetString("Import", resourceCulture);
            }
        }

        public static string ImportProjectDescription {
            get {
                return ResourceManager.GetString("ImportProjectDescription", resourceCulture);
            }
        }

        public static string NotAProject {
            get {
                return ResourceManager.GetString("NotAProject", resourceCulture);
            }
        }

        public static string Open {
            get {
                return ResourceManager.GetString("Open", resourceCulture);
            }
        }

        public static string OpenProjectDescription {
            get {
                return ResourceManager.GetString("OpenProjectDescription", resourceCulture);
            }
        }

        public static string PWCaption {
            get {
                return ResourceManager.GetString("PWCaption", resourceCulture);
            }
        }

        public static string QuestionAboutSavePath {
            get {
                return ResourceManager.GetString("QuestionAboutSavePath", resourceCulture);
            }
        }

        public static string QuestionAboutSearchPath {
            get {
                return ResourceManager.GetString("QuestionAboutSearchPath", resourceCulture);
            }
        }

        public static string TargetFileFilter {
            get {
                return ResourceManager.GetString("TargetFileFilter", resourceCulture);
            }
        }
    }
}
