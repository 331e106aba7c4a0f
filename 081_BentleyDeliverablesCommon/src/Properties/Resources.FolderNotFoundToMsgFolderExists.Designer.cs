namespace Bentley.Deliverables.Common.Properties {
    public partial class Resources {
        
        public static string TXT_FOLDER_NOT_FOUND_CAN_BE_DELETED {
            get {
                return ResourceManager.GetString("TXT_FOLDER_NOT_FOUND_CAN_BE_DELETED", resourceCulture);
            }
        }
        
        public static string TXT_FOLDER_NOT_FOUND_NON_PRIMARY_PROJECT {
            get {
                return ResourceManager.GetString("TXT_FOLDER_NOT_FOUND_NON_PRIMARY_PROJECT", resourceCulture);
            }
        }
        
        public static string TXT_FOLDER_PATH_TOO_LONG {
            get {
                return ResourceManager.GetString("TXT_FOLDER_PATH_TOO_LONG", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_ATTACHMENTS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_ATTACHMENTS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_COMMENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_COMMENT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_COMPANY_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_COMPANY_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_FROM_RFI_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_FROM_RFI_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_ID_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_ID_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_PROGRESS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_PROGRESS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_PURPOSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_PURPOSE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONDER_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONDER_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSE_DATE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSE_DATE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSES_COPYING_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSES_COPYING_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSES_COPYING_ROW_ALL_COPIED_ON {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSES_COPYING_ROW_ALL_COPIED_ON", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSES_COPYING_ROW_AUTO {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSES_COPYING_ROW_AUTO", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSES_COPYING_ROW_MANUAL {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSES_COPYING_ROW_MANUAL", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSES_COPYING_ROW_NOT_COPIED_YET {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSES_COPYING_ROW_NOT_COPIED_YET", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RESPONSES_COPYING_ROW_SOME_COPIED_ON {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RESPONSES_COPYING_ROW_SOME_COPIED_ON", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFI_ANSWERED {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFI_ANSWERED", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFI_PENDING {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFI_PENDING", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFI_REJECTED {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFI_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFI_REVIEW_PENDING {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFI_REVIEW_PENDING", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFI_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFI_SUBJECT", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFIS_MENU_NO_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFIS_MENU_NO_ATTACHMENTS", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_RFIS_MENU_OPEN_ATTACHMENT {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_RFIS_MENU_OPEN_ATTACHMENT", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_SENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_SENT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_STATUS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_STATUS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_SUBJECT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_SUBJECT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_TR_COPY_RESPONSES_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_TR_COPY_RESPONSES_MESSAGE", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_TR_COPY_RESPONSES_NOT_FOUND {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_TR_COPY_RESPONSES_NOT_FOUND", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDED_TR_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_FORWARDED_TR_SUBJECT", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDING_AUTO_CONSOLIDATION_DETAILS {
            get {
                return ResourceManager.GetString("TXT_FORWARDING_AUTO_CONSOLIDATION_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_FORWARDING_AUTO_CONSOLIDATION_TITLE {
            get {
                return ResourceManager.GetString("TXT_FORWARDING_AUTO_CONSOLIDATION_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_GO_TO_FOLDER_BUTTON {
            get {
                return ResourceManager.GetString("TXT_GO_TO_FOLDER_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_GROUP_DELETED {
            get {
                return ResourceManager.GetString("TXT_GROUP_DELETED", resourceCulture);
            }
        }
        
        public static string TXT_GROUP_MEMBERS_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_GROUP_MEMBERS_DLG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_GROUP_PERMISSION_RECREATE_CHANGES_EXIST_INFO {
            get {
                return ResourceManager.GetString("TXT_GROUP_PERMISSION_RECREATE_CHANGES_EXIST_INFO", resourceCulture);
            }
        }
        
        public static string TXT_HINT_NO_MATCHES_FOUND {
            get {
                return ResourceManager.GetString("TXT_HINT_NO_MATCHES_FOUND", resourceCulture);
            }
        }
        
        public static string TXT_HINT_NO_PROJECT_PARTICIPANTS {
            get {
                return ResourceManager.GetString("TXT_HINT_NO_PROJECT_PARTICIPANTS", resourceCulture);
            }
        }
        
        public static string TXT_HINT_NO_RFIS_FOUND {
            get {
                return ResourceManager.GetString("TXT_HINT_NO_RFIS_FOUND", resourceCulture);
            }
        }
        
        public static string TXT_HINT_NO_TRS_FOUND {
            get {
                return ResourceManager.GetString("TXT_HINT_NO_TRS_FOUND", resourceCulture);
            }
        }
        
        public static string TXT_HINT_SEARCH_DOCUMENTS {
            get {
                return ResourceManager.GetString("TXT_HINT_SEARCH_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string TXT_HINT_SEARCH_PROJECTS {
            get {
                return ResourceManager.GetString("TXT_HINT_SEARCH_PROJECTS", resourceCulture);
            }
        }
        
        public static string TXT_HINT_SEARCH_USERS {
            get {
                return ResourceManager.GetString("TXT_HINT_SEARCH_USERS", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_ACCESS_DENIED {
            get {
                return ResourceManager.GetString("TXT_IMPORT_ACCESS_DENIED", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_ACCESS_VERSIONING_DENIED {
            get {
                return ResourceManager.GetString("TXT_IMPORT_ACCESS_VERSIONING_DENIED", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_ATTR_MISSING {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_ATTR_MISSING", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_ATTR_REQ {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_ATTR_REQ", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_ATTR_VALUES {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_ATTR_VALUES", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_CONFLICTING {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_CONFLICTING", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_FINAL {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_FINAL", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_LOCKED {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_LOCKED", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_VERSIONED {
            get {
                return ResourceManager.GetString("TXT_IMPORT_FAILED_LIST_DIALOG_TEXT_VERSIONED", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_MULTILINKED_PROJECT {
            get {
                return ResourceManager.GetString("TXT_IMPORT_MULTILINKED_PROJECT", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_PROGRESS_INITIALIZING {
            get {
                return ResourceManager.GetString("TXT_IMPORT_PROGRESS_INITIALIZING", resourceCulture);
            }
        }
        
        public static string TXT_IMPORT_RESP_BUTTON {
            get {
                return ResourceManager.GetString("TXT_IMPORT_RESP_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_IMPORTING_DOWNLOAD_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_IMPORTING_DOWNLOAD_ATTACHMENTS", resourceCulture);
            }
        }
        
        public static string TXT_IMPORTING_DOWNLOAD_RESPONSE_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_IMPORTING_DOWNLOAD_RESPONSE_ATTACHMENTS", resourceCulture);
            }
        }
        
        public static string TXT_IMPORTING_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_IMPORTING_RESPONSES", resourceCulture);
            }
        }
        
        public static string TXT_IMPORTING_RFI_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_IMPORTING_RFI_ATTACHMENTS", resourceCulture);
            }
        }
        
        public static string TXT_IMPORTING_TR_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_IMPORTING_TR_ATTACHMENTS", resourceCulture);
            }
        }
        
        public static string TXT_IMPORTING_TR_DOWNLOAD_FROM_CLOUD {
            get {
                return ResourceManager.GetString("TXT_IMPORTING_TR_DOWNLOAD_FROM_CLOUD", resourceCulture);
            }
        }
        
        public static string TXT_INC_STORAGE_DEFAULT_APPLIED {
            get {
                return ResourceManager.GetString("TXT_INC_STORAGE_DEFAULT_APPLIED", resourceCulture);
            }
        }
        
        public static string TXT_INC_STORAGE_LOCATION_NOT_ALLOWED {
            get {
                return ResourceManager.GetString("TXT_INC_STORAGE_LOCATION_NOT_ALLOWED", resourceCulture);
            }
        }
        
        public static string TXT_INC_STORAGE_NOT_FOUND {
            get {
                return ResourceManager.GetString("TXT_INC_STORAGE_NOT_FOUND", resourceCulture);
            }
        }
        
        public static string TXT_INSIGHTS_TITLE {
            get {
                return ResourceManager.GetString("TXT_INSIGHTS_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_INVALID_CHARACTER {
            get {
                return ResourceManager.GetString("TXT_INVALID_CHARACTER", resourceCulture);
            }
        }
        
        public static string TXT_INVALID_NAME {
            get {
                return ResourceManager.GetString("TXT_INVALID_NAME", resourceCulture);
            }
        }
        
        public static string TXT_INVALID_PREFIX {
            get {
                return ResourceManager.GetString("TXT_INVALID_PREFIX", resourceCulture);
            }
        }
        
        public static string TXT_INVITE_INTERNAL_RECIPIENT_AS_EXTERNAL_TITLE {
            get {
                return ResourceManager.GetString("TXT_INVITE_INTERNAL_RECIPIENT_AS_EXTERNAL_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_INVITE_INTERNAL_RECIPIENT_AS_EXTERNAL_WARN {
            get {
                return ResourceManager.GetString("TXT_INVITE_INTERNAL_RECIPIENT_AS_EXTERNAL_WARN", resourceCulture);
            }
        }
        
        public static string TXT_INVITE_RECIPIENT_NOTES {
            get {
                return ResourceManager.GetString("TXT_INVITE_RECIPIENT_NOTES", resourceCulture);
            }
        }
        
        public static string TXT_INVITE_RECIPIENT_TITLE {
            get {
                return ResourceManager.GetString("TXT_INVITE_RECIPIENT_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_FAILED_ERROR_CLASSIFICATION_NOT_SET {
            get {
                return ResourceManager.GetString("TXT_ISSUE_FAILED_ERROR_CLASSIFICATION_NOT_SET", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_FAILED_ERROR_CLASSIFICATION_NOT_SET_DETAILS {
            get {
                return ResourceManager.GetString("TXT_ISSUE_FAILED_ERROR_CLASSIFICATION_NOT_SET_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_FAILED_ERROR_REQUIRED_EMPTY {
            get {
                return ResourceManager.GetString("TXT_ISSUE_FAILED_ERROR_REQUIRED_EMPTY", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_FAILED_ERROR_REQUIRED_EMPTY_DETAILS {
            get {
                return ResourceManager.GetString("TXT_ISSUE_FAILED_ERROR_REQUIRED_EMPTY_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_FAILED_ERROR_VERSION_INVITES {
            get {
                return ResourceManager.GetString("TXT_ISSUE_FAILED_ERROR_VERSION_INVITES", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_FAILED_ERROR_VERSION_INVITES_DETAILS {
            get {
                return ResourceManager.GetString("TXT_ISSUE_FAILED_ERROR_VERSION_INVITES_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_IN_PROGRESS {
            get {
                return ResourceManager.GetString("TXT_ISSUE_IN_PROGRESS", resourceCulture);
            }
        }
        
        public static string TXT_ISSUE_UPLOADING_FILES {
            get {
                return ResourceManager.GetString("TXT_ISSUE_UPLOADING_FILES", resourceCulture);
            }
        }
        
        public static string TXT_ISSUEDATE_STATIC {
            get {
                return ResourceManager.GetString("TXT_ISSUEDATE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_ISSUEDBY_STATIC {
            get {
                return ResourceManager.GetString("TXT_ISSUEDBY_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_IVALID_SYMBOL_IN_PATH {
            get {
                return ResourceManager.GetString("TXT_IVALID_SYMBOL_IN_PATH", resourceCulture);
            }
        }
        
        public static string TXT_LABEL_FOUND_PROJECTS {
            get {
                return ResourceManager.GetString("TXT_LABEL_FOUND_PROJECTS", resourceCulture);
            }
        }
        
        public static string TXT_LABEL_FOUND_PROJECTS_INIT {
            get {
                return ResourceManager.GetString("TXT_LABEL_FOUND_PROJECTS_INIT", resourceCulture);
            }
        }
        
        public static string TXT_LABEL_USER_GROUP {
            get {
                return ResourceManager.GetString("TXT_LABEL_USER_GROUP", resourceCulture);
            }
        }
        
        public static string TXT_LABEL_USER_LIST {
            get {
                return ResourceManager.GetString("TXT_LABEL_USER_LIST", resourceCulture);
            }
        }
        
        public static string TXT_LICENSE_EVAL_MODE {
            get {
                return ResourceManager.GetString("TXT_LICENSE_EVAL_MODE", resourceCulture);
            }
        }
        
        public static string TXT_LINK_TO_PORTAL_SETTINGS {
            get {
                return ResourceManager.GetString("TXT_LINK_TO_PORTAL_SETTINGS", resourceCulture);
            }
        }
        
        public static string TXT_LINK_TO_PORTAL_SETTINGS_TURN_ON {
            get {
                return ResourceManager.GetString("TXT_LINK_TO_PORTAL_SETTINGS_TURN_ON", resourceCulture);
            }
        }
        
        public static string TXT_LIST_STATUS_CONFIDENTIAL {
            get {
                return ResourceManager.GetString("TXT_LIST_STATUS_CONFIDENTIAL", resourceCulture);
            }
        }
        
        public static string TXT_MANAGE_EXTERNAL_ORG {
            get {
                return ResourceManager.GetString("TXT_MANAGE_EXTERNAL_ORG", resourceCulture);
            }
        }
        
        public static string TXT_MANAGE_PARTICIPANTS_TOOLIP {
            get {
                return ResourceManager.GetString("TXT_MANAGE_PARTICIPANTS_TOOLIP", resourceCulture);
            }
        }
        
        public static string TXT_MANDATORY_FIELDS_INFO {
            get {
                return ResourceManager.GetString("TXT_MANDATORY_FIELDS_INFO", resourceCulture);
            }
        }
        
        public static string TXT_MENU_ACCESS_DASHBOARDS {
            get {
                return ResourceManager.GetString("TXT_MENU_ACCESS_DASHBOARDS", resourceCulture);
            }
        }
        
        public static string TXT_MENU_ACCESS_PORTAL {
            get {
                return ResourceManager.GetString("TXT_MENU_ACCESS_PORTAL", resourceCulture);
            }
        }
        
        public static string TXT_MENU_CHANGE_ROLE {
            get {
                return ResourceManager.GetString("TXT_MENU_CHANGE_ROLE", resourceCulture);
            }
        }
        
        public static string TXT_MENU_DELETE_DRAFT {
            get {
                return ResourceManager.GetString("TXT_MENU_DELETE_DRAFT", resourceCulture);
            }
        }
        
        public static string TXT_MENU_EXPORT {
            get {
                return ResourceManager.GetString("TXT_MENU_EXPORT", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_ALL {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_ALL", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_ALL_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_ALL_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_ALL_NOT_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_ALL_NOT_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_ALL_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_ALL_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_ASSIGNED_TO_ME {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_ASSIGNED_TO_ME", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_ASSIGNED_TO_ME_NOT_RESPONDED {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_ASSIGNED_TO_ME_NOT_RESPONDED", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_CREATED_BY_ME {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_CREATED_BY_ME", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_CREATED_OR_ISSUED_BY_ME {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_CREATED_OR_ISSUED_BY_ME", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_INCLUDE_ARCHIVED {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_INCLUDE_ARCHIVED", resourceCulture);
            }
        }
        
        public static string TXT_MENU_FILTER_SHOW {
            get {
                return ResourceManager.GetString("TXT_MENU_FILTER_SHOW", resourceCulture);
            }
        }
        
        public static string TXT_MENU_INSIGHTS_DISABLED {
            get {
                return ResourceManager.GetString("TXT_MENU_INSIGHTS_DISABLED", resourceCulture);
            }
        }
        
        public static string TXT_MENU_INSIGHTS_ENABLED {
            get {
                return ResourceManager.GetString("TXT_MENU_INSIGHTS_ENABLED", resourceCulture);
            }
        }
        
        public static string TXT_MENU_LOGIN {
            get {
                return ResourceManager.GetString("TXT_MENU_LOGIN", resourceCulture);
            }
        }
        
        public static string TXT_MENU_LOGOUT {
            get {
                return ResourceManager.GetString("TXT_MENU_LOGOUT", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_CORRESPONDENCE_DRAFT_BY_EXISTING {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_CORRESPONDENCE_DRAFT_BY_EXISTING", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_DRAFT_BY_EXISTING {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_DRAFT_BY_EXISTING", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_GENERAL_CORRESPONDENCE {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_GENERAL_CORRESPONDENCE", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_RFI {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_RFI", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_RFI_DRAFT_BY_EXISTING {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_RFI_DRAFT_BY_EXISTING", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_TRANSMITTAL {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_TRANSMITTAL", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_TRANSMITTAL_PROMPT {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_TRANSMITTAL_PROMPT", resourceCulture);
            }
        }
        
        public static string TXT_MENU_NEW_TRANSMITTAL_TB {
            get {
                return ResourceManager.GetString("TXT_MENU_NEW_TRANSMITTAL_TB", resourceCulture);
            }
        }
        
        public static string TXT_MENU_PROPERTIES {
            get {
                return ResourceManager.GetString("TXT_MENU_PROPERTIES", resourceCulture);
            }
        }
        
        public static string TXT_MENU_REMOVE_SAVED_SEARCH {
            get {
                return ResourceManager.GetString("TXT_MENU_REMOVE_SAVED_SEARCH", resourceCulture);
            }
        }
        
        public static string TXT_MENU_SELECT_ALL {
            get {
                return ResourceManager.GetString("TXT_MENU_SELECT_ALL", resourceCulture);
            }
        }
        
        public static string TXT_MENU_SENDTO_TRANSMITTALS {
            get {
                return ResourceManager.GetString("TXT_MENU_SENDTO_TRANSMITTALS", resourceCulture);
            }
        }
        
        public static string TXT_MENU_SENDTO_TRANSMITTALS_PROMPT {
            get {
                return ResourceManager.GetString("TXT_MENU_SENDTO_TRANSMITTALS_PROMPT", resourceCulture);
            }
        }
        
        public static string TXT_MENU_SETTINGS {
            get {
                return ResourceManager.GetString("TXT_MENU_SETTINGS", resourceCulture);
            }
        }
        
        public static string TXT_MESSAGE_DO_NOT_SHOW {
            get {
                return ResourceManager.GetString("TXT_MESSAGE_DO_NOT_SHOW", resourceCulture);
            }
        }
        
        public static string TXT_MGRTYPE_GROUP {
            get {
                return ResourceManager.GetString("TXT_MGRTYPE_GROUP", resourceCulture);
            }
        }
        
        public static string TXT_MGRTYPE_USER {
            get {
                return ResourceManager.GetString("TXT_MGRTYPE_USER", resourceCulture);
            }
        }
        
        public static string TXT_MGRTYPE_USERLIST {
            get {
                return ResourceManager.GetString("TXT_MGRTYPE_USERLIST", resourceCulture);
            }
        }
        
        public static string TXT_MNU_FOLDER_DELETE {
            get {
                return ResourceManager.GetString("TXT_MNU_FOLDER_DELETE", resourceCulture);
            }
        }
        
        public static string TXT_MNU_FOLDER_NEW {
            get {
                return ResourceManager.GetString("TXT_MNU_FOLDER_NEW", resourceCulture);
            }
        }
        
        public static string TXT_MNU_FOLDER_RENAME {
            get {
                return ResourceManager.GetString("TXT_MNU_FOLDER_RENAME", resourceCulture);
            }
        }
        
        public static string TXT_MODIFIEDBY_STATIC {
            get {
                return ResourceManager.GetString("TXT_MODIFIEDBY_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_MORE_ATTACHMENTS_BTN {
            get {
                return ResourceManager.GetString("TXT_MORE_ATTACHMENTS_BTN", resourceCulture);
            }
        }
        
        public static string TXT_MORE_RECIPIENTS {
            get {
                return ResourceManager.GetString("TXT_MORE_RECIPIENTS", resourceCulture);
            }
        }
        
        public static string TXT_MSG_CANTDEL_DRAFT {
            get {
                return ResourceManager.GetString("TXT_MSG_CANTDEL_DRAFT", resourceCulture);
            }
        }
        
        public static string TXT_MSG_DEL_DRAFT_ISSUING {
            get {
                return ResourceManager.GetString("TXT_MSG_DEL_DRAFT_ISSUING", resourceCulture);
            }
        }
        
        public static string TXT_MSG_DEL_DRAFT_SENT_FOR_REVIEW {
            get {
                return ResourceManager.GetString("TXT_MSG_DEL_DRAFT_SENT_FOR_REVIEW", resourceCulture);
            }
        }
        
        public static string TXT_MSG_DXM_VALIDATION_CAPTION {
            get {
                return ResourceManager.GetString("TXT_MSG_DXM_VALIDATION_CAPTION", resourceCulture);
            }
        }
        
        public static string TXT_MSG_DXM_VALIDATION_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_MSG_DXM_VALIDATION_MESSAGE", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_CONFIRM_DEL {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_CONFIRM_DEL", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_CONFIRM_DEL_SUBFOLDERS {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_CONFIRM_DEL_SUBFOLDERS", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_CONFIRM_DROP_CONFLICT {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_CONFIRM_DROP_CONFLICT", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_CONFIRM_DROP_TOO_LONG {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_CONFIRM_DROP_TOO_LONG", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_CONFIRM_EXISTING_DOC {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_CONFIRM_EXISTING_DOC", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_ERR_DROP_CONFLICT {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_ERR_DROP_CONFLICT", resourceCulture);
            }
        }
        
        public static string TXT_MSG_FOLDER_EXISTS {
            get {
                return ResourceManager.GetString("TXT_MSG_FOLDER_EXISTS", resourceCulture);
            }
        }
    }
}
