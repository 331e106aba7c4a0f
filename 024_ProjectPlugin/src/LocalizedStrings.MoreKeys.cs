/*
 * Adds static text properties to the partial LocalizedStrings class. Each getter passes a key
 * equal to its own property name to ResourceManager.GetString with resourceCulture and returns the
 * result. Nothing is cached, so every read repeats the lookup. When resourceCulture is null, the
 * ResourceManager uses the current UI culture and falls back to the neutral resources. A key with
 * no entry in a present resource set yields null rather than an exception.
 */
namespace ProjectPlugin {
    // The keys the code reads that 130's LocalizedStrings.Designer.cs lacks (texts in LocalizedStrings.resx).
    public partial class LocalizedStrings {
        /// <summary>
        /// The key is a string literal, separate from the property name. A rename in the resource
        /// file must therefore be mirrored in the literal. GetString compares names
        /// case-sensitively by default.
        /// </summary>
        public static string AttachCadCommand_GetItemPath_Cannot_resolve_document_mapped_path => ResourceManager.GetString("AttachCadCommand_GetItemPath_Cannot_resolve_document_mapped_path", resourceCulture);
        public static string CancelPublishConfirmationMsg => ResourceManager.GetString("CancelPublishConfirmationMsg", resourceCulture);
        public static string Cancel_Content => ResourceManager.GetString("Cancel_Content", resourceCulture);
        public static string CannotAddReferenceError => ResourceManager.GetString("CannotAddReferenceError", resourceCulture);
        public static string CannotCheckInFileError => ResourceManager.GetString("CannotCheckInFileError", resourceCulture);
        public static string CannotFindFileError => ResourceManager.GetString("CannotFindFileError", resourceCulture);
        public static string CreatedInLaterVersionCannotOpen => ResourceManager.GetString("CreatedInLaterVersionCannotOpen", resourceCulture);
        /// <summary>
        /// Each stage text is its own resource entry, read separately, so a stage added to the
        /// resources needs its own property here as well.
        /// </summary>
        public static string DWGPublish_Stage_1 => ResourceManager.GetString("DWGPublish_Stage_1", resourceCulture);
        public static string DWGPublish_Stage_2 => ResourceManager.GetString("DWGPublish_Stage_2", resourceCulture);
        public static string DWGPublish_Stage_3 => ResourceManager.GetString("DWGPublish_Stage_3", resourceCulture);
        public static string DWGPublish_Title => ResourceManager.GetString("DWGPublish_Title", resourceCulture);
        public static string Document_to_import => ResourceManager.GetString("Document_to_import", resourceCulture);
        /// <summary>
        /// Both ETransmitHook keys keep an upper-case E, unlike the eTransmitPublish keys below.
        /// Case matters because the lookup is case-sensitive by default.
        /// </summary>
        public static string ETransmitHook_CannotReadAttributesWarning => ResourceManager.GetString("ETransmitHook_CannotReadAttributesWarning", resourceCulture);
        public static string ETransmitHook_Save_Click_Cannot_publish_to_pw_0 => ResourceManager.GetString("ETransmitHook_Save_Click_Cannot_publish_to_pw_0", resourceCulture);
        public static string Export_Cad_Formats_DWG => ResourceManager.GetString("Export_Cad_Formats_DWG", resourceCulture);
        /// <summary>
        /// The key keeps the exact spelling of the property, including the spelling of its first
        /// word. A spelling change on one side alone makes GetString return null.
        /// </summary>
        public static string Extenstions_GetNameByRule_Attribute___0____icontains_illegal_characters => ResourceManager.GetString("Extenstions_GetNameByRule_Attribute___0____icontains_illegal_characters", resourceCulture);
        public static string Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0____illegal_characters => ResourceManager.GetString("Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0____illegal_characters", resourceCulture);
        public static string InvalidItemError => ResourceManager.GetString("InvalidItemError", resourceCulture);
        public static string LinkForbidden => ResourceManager.GetString("LinkForbidden", resourceCulture);
        public static string LinkLoadCanceled => ResourceManager.GetString("LinkLoadCanceled", resourceCulture);
        public static string MappingNameAlreadyExists => ResourceManager.GetString("MappingNameAlreadyExists", resourceCulture);
        /// <summary>
        /// Long keys like this one are looked up in full; no prefix matching takes place, so the
        /// resource entry must carry the whole name.
        /// </summary>
        public static string MappingViewModel_WarningText_There_is_no_associated_ProjectWise_project_to_be_used_as_target_for_mapping => ResourceManager.GetString("MappingViewModel_WarningText_There_is_no_associated_ProjectWise_project_to_be_used_as_target_for_mapping", resourceCulture);
        public static string NoModelAccess => ResourceManager.GetString("NoModelAccess", resourceCulture);
        public static string OperationFailedCreatedInLaterRevitVersion => ResourceManager.GetString("OperationFailedCreatedInLaterRevitVersion", resourceCulture);
        /// <summary>
        /// Print is a short generic key; it returns whatever text the resource file stores under
        /// that exact name for the current resourceCulture.
        /// </summary>
        public static string Print => ResourceManager.GetString("Print", resourceCulture);
        public static string PublishDWGCommand_Execute_Cannot_Create_Temporary_Folder => ResourceManager.GetString("PublishDWGCommand_Execute_Cannot_Create_Temporary_Folder", resourceCulture);
        public static string PublishDWGCommand_Execute_Cannot_Publish_File_Or_PathName_TooLong => ResourceManager.GetString("PublishDWGCommand_Execute_Cannot_Publish_File_Or_PathName_TooLong", resourceCulture);
        public static string PublishDWGCommand_Execute_Cannot_publish_to_pw => ResourceManager.GetString("PublishDWGCommand_Execute_Cannot_publish_to_pw", resourceCulture);
        public static string PublishFamilyCommand_Execute_Cannot_create_temporary_folder => ResourceManager.GetString("PublishFamilyCommand_Execute_Cannot_create_temporary_folder", resourceCulture);
        public static string PublishFamilyCommand_Execute_Failed_to_publish_to_pw => ResourceManager.GetString("PublishFamilyCommand_Execute_Failed_to_publish_to_pw", resourceCulture);
        public static string PublishImpr_Execute_Failed_to_publish_iModel_to_pw => ResourceManager.GetString("PublishImpr_Execute_Failed_to_publish_iModel_to_pw", resourceCulture);
        public static string UnpublishedDocs => ResourceManager.GetString("UnpublishedDocs", resourceCulture);
        public static string ViewPrintedHelper_PublishView_Failed_to_publish_to_pw_0 => ResourceManager.GetString("ViewPrintedHelper_PublishView_Failed_to_publish_to_pw_0", resourceCulture);
        /// <summary>
        /// eTransmitPublish_Stage1 to Stage4 start with a lower-case letter, unlike
        /// DWGPublish_Stage_1 to _3, and have no underscore before the digit. Each key must match
        /// its resource entry character for character.
        /// </summary>
        public static string eTransmitPublish_Stage1 => ResourceManager.GetString("eTransmitPublish_Stage1", resourceCulture);
        public static string eTransmitPublish_Stage2 => ResourceManager.GetString("eTransmitPublish_Stage2", resourceCulture);
        public static string eTransmitPublish_Stage3 => ResourceManager.GetString("eTransmitPublish_Stage3", resourceCulture);
        public static string eTransmitPublish_Stage4 => ResourceManager.GetString("eTransmitPublish_Stage4", resourceCulture);
        public static string eTransmitPublish_Title => ResourceManager.GetString("eTransmitPublish_Title", resourceCulture);
    }
}
