using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Resources;

namespace ODMAManagedArx
{

    public class ManagedServices
    {
        public static ICommandHandlerProvider CommandHandlerProvider { get; set; }

        public ManagedServices()
        {
        }
    }

    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [DebuggerNonUserCode]
    public class LocalizedStrings
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal LocalizedStrings()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public static ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, (ResourceManager)null))
                {
                    resourceMan = new ResourceManager("ODMAManagedArx.LocalizedStrings", typeof(LocalizedStrings).Assembly);
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public static CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        public static string BackgroundExportFailed
        {
            get
            {
                return ResourceManager.GetString("BackgroundExportFailed", resourceCulture);
            }
        }

        public static string BackgroundExportInProgress
        {
            get
            {
                return ResourceManager.GetString("BackgroundExportInProgress", resourceCulture);
            }
        }

        public static string Cancel_Content
        {
            get
            {
                return ResourceManager.GetString("Cancel_Content", resourceCulture);
            }
        }

        public static string CannotCaptureLayout
        {
            get
            {
                return ResourceManager.GetString("CannotCaptureLayout", resourceCulture);
            }
        }

        public static string CannotSwitchLayoutError
        {
            get
            {
                return ResourceManager.GetString("CannotSwitchLayoutError", resourceCulture);
            }
        }

        public static string Caption__
        {
            get
            {
                return ResourceManager.GetString("Caption__", resourceCulture);
            }
        }

        public static string DisableIntegration
        {
            get
            {
                return ResourceManager.GetString("DisableIntegration", resourceCulture);
            }
        }

        public static string DisableIntegrationTemporaryProhibitedToolTip
        {
            get
            {
                return ResourceManager.GetString("DisableIntegrationTemporaryProhibitedToolTip", resourceCulture);
            }
        }

        public static string DisableIntegrationToolTip
        {
            get
            {
                return ResourceManager.GetString("DisableIntegrationToolTip", resourceCulture);
            }
        }

        public static string DocumentLocationNotDefinedError
        {
            get
            {
                return ResourceManager.GetString("DocumentLocationNotDefinedError", resourceCulture);
            }
        }

        public static string DocumentNotFoundError
        {
            get
            {
                return ResourceManager.GetString("DocumentNotFoundError", resourceCulture);
            }
        }

        public static string DocumentNotOpenError
        {
            get
            {
                return ResourceManager.GetString("DocumentNotOpenError", resourceCulture);
            }
        }

        public static string EnableIntegration
        {
            get
            {
                return ResourceManager.GetString("EnableIntegration", resourceCulture);
            }
        }

        public static string EnableIntegrationProhibitedToolTip
        {
            get
            {
                return ResourceManager.GetString("EnableIntegrationProhibitedToolTip", resourceCulture);
            }
        }

        public static string EnableIntegrationToolTip
        {
            get
            {
                return ResourceManager.GetString("EnableIntegrationToolTip", resourceCulture);
            }
        }

        public static string Error
        {
            get
            {
                return ResourceManager.GetString("Error", resourceCulture);
            }
        }

        public static string ImageEditor_Create_Attachment
        {
            get
            {
                return ResourceManager.GetString("ImageEditor_Create_Attachment", resourceCulture);
            }
        }

        public static string FileTypeValidationError
        {
            get
            {
                return ResourceManager.GetString("FileTypeValidationError", resourceCulture);
            }
        }

        public static string Integration
        {
            get
            {
                return ResourceManager.GetString("Integration", resourceCulture);
            }
        }

        public static string IssuesPaletteName
        {
            get
            {
                return ResourceManager.GetString("IssuesPaletteName", resourceCulture);
            }
        }

        public static string IssuesPalette_FileNameCannotContainChars
        {
            get
            {
                return ResourceManager.GetString("IssuesPalette_FileNameCannotContainChars", resourceCulture);
            }
        }

        public static string IssuesWorkflowDescription
        {
            get
            {
                return ResourceManager.GetString("IssuesWorkflowDescription", resourceCulture);
            }
        }

        public static string IssueTypeNotSupportedError
        {
            get
            {
                return ResourceManager.GetString("IssueTypeNotSupportedError", resourceCulture);
            }
        }

        public static string MissingLayoutError
        {
            get
            {
                return ResourceManager.GetString("MissingLayoutError", resourceCulture);
            }
        }

        public static string Name__
        {
            get
            {
                return ResourceManager.GetString("Name__", resourceCulture);
            }
        }

        public static string OK_Content
        {
            get
            {
                return ResourceManager.GetString("OK_Content", resourceCulture);
            }
        }

        public static string ProfileExpImp_0_were_not_resolved_by_identifier_on_selected_datasource
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_0_were_not_resolved_by_identifier_on_selected_datasource", resourceCulture);
            }
        }

        public static string ProfileExpImp_0_were_not_resolved_by_path_on_selected_datasource
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_0_were_not_resolved_by_path_on_selected_datasource", resourceCulture);
            }
        }

        public static string ProfileExpImp_document_s_
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_document_s_", resourceCulture);
            }
        }

        public static string ProfileExpImp_Failed_to_write_output_file_
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_Failed_to_write_output_file_", resourceCulture);
            }
        }

        public static string ProfileExpImp_folder_s_
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_folder_s_", resourceCulture);
            }
        }

        public static string ProfileExpImp_left_original_values
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_left_original_values", resourceCulture);
            }
        }

        public static string ProfileExpImp_Logging_in_to_ProjectWise_was_skipped_during_0_values_were_not_updated
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_Logging_in_to_ProjectWise_was_skipped_during_0_values_were_not_updated", resourceCulture);
            }
        }

        public static string ProfileExpImp_profile_export
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_profile_export", resourceCulture);
            }
        }

        public static string ProfileExpImp_profile_import
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_profile_import", resourceCulture);
            }
        }

        public static string ProfileExpImp_Should_0_to_be_continued_and_finished_
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_Should_0_to_be_continued_and_finished_", resourceCulture);
            }
        }

        public static string ProfileExpImp_There_are_found_variable_values_to_ProjectWise_
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_There_are_found_variable_values_to_ProjectWise_", resourceCulture);
            }
        }

        public static string ProfileExpImp_There_were_the_following_errors_during_0_
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_There_were_the_following_errors_during_0_", resourceCulture);
            }
        }

        public static string ProfileExpImp_values_are_skipped
        {
            get
            {
                return ResourceManager.GetString("ProfileExpImp_values_are_skipped", resourceCulture);
            }
        }

        public static string SelectFromDisk
        {
            get
            {
                return ResourceManager.GetString("SelectFromDisk", resourceCulture);
            }
        }

        public static string SelfAttachWarning
        {
            get
            {
                return ResourceManager.GetString("SelfAttachWarning", resourceCulture);
            }
        }

        public static string Yes
        {
            get
            {
                return ResourceManager.GetString("Yes", resourceCulture);
            }
        }

        public static string No
        {
            get
            {
                return ResourceManager.GetString("No", resourceCulture);
            }
        }

        public static string DocAlreadyExists
        {
            get
            {
                return ResourceManager.GetString("DocAlreadyExists", resourceCulture);
            }
        }

        public static string DoThisForAllPossibleConflicts
        {
            get
            {
                return ResourceManager.GetString("DoThisForAllPossibleConflicts", resourceCulture);
            }
        }
    }
}
