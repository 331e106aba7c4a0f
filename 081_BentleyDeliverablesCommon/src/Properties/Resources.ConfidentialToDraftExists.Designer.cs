namespace Bentley.Deliverables.Common.Properties {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    public partial class Resources {
        
        public static string TXT_CONFIDENTIAL_SUBMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO {
            get {
                return ResourceManager.GetString("TXT_CONFIDENTIAL_SUBMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO", resourceCulture);
            }
        }
        
        public static string TXT_CONFIDENTIAL_SUBMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO2 {
            get {
                return ResourceManager.GetString("TXT_CONFIDENTIAL_SUBMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO2", resourceCulture);
            }
        }
        
        public static string TXT_CONFIDENTIAL_TR_DATA_STORAGE_STATUS {
            get {
                return ResourceManager.GetString("TXT_CONFIDENTIAL_TR_DATA_STORAGE_STATUS", resourceCulture);
            }
        }
        
        public static string TXT_CONFIDENTIAL_TR_IMPORT_INFO {
            get {
                return ResourceManager.GetString("TXT_CONFIDENTIAL_TR_IMPORT_INFO", resourceCulture);
            }
        }
        
        public static string TXT_CONFIDENTIAL_TRANSMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO {
            get {
                return ResourceManager.GetString("TXT_CONFIDENTIAL_TRANSMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO", resourceCulture);
            }
        }
        
        public static string TXT_CONFIDENTIAL_TRANSMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO2 {
            get {
                return ResourceManager.GetString("TXT_CONFIDENTIAL_TRANSMITTAL_CONTENTS_AUTO_IMPORT_DISABLED_INFO2", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_ARCHIVATION {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_ARCHIVATION", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_BTN {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_BTN", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_CONTINUE_DELETE_DRAFTS {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_CONTINUE_DELETE_DRAFTS", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_DELEGATION_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_DELEGATION_MESSAGE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_DELEGATION_MESSAGE_ADDITIONAL_RESPONDER {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_DELEGATION_MESSAGE_ADDITIONAL_RESPONDER", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_DELEGATION_MESSAGE_ADDITIONAL_REVIEWER {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_DELEGATION_MESSAGE_ADDITIONAL_REVIEWER", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_DELEGATION_TITLE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_DELEGATION_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_DELETE_DRAFT {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_DELETE_DRAFT", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_EXTERNAL_USERS_DIALOG_LINE1 {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_EXTERNAL_USERS_DIALOG_LINE1", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_EXTERNAL_USERS_DIALOG_LINE2 {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_EXTERNAL_USERS_DIALOG_LINE2", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_EXTERNAL_USERS_DIALOG_MORE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_EXTERNAL_USERS_DIALOG_MORE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_EXTERNAL_USERS_DIALOG_SHOW_MORE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_EXTERNAL_USERS_DIALOG_SHOW_MORE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_EXTERNAL_USERS_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_EXTERNAL_USERS_DIALOG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_ISSUE_INFO {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_ISSUE_INFO", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_ISSUE_LINK {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_ISSUE_LINK", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_ISSUE_TITLE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_ISSUE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_NOTIFY {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_NOTIFY", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_REMOVE_PARTICIPANT_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_REMOVE_PARTICIPANT_SUBTITLE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_REMOVE_PARTICIPANT_TEXT {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_REMOVE_PARTICIPANT_TEXT", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_REMOVE_PARTICIPANT_TITLE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_REMOVE_PARTICIPANT_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_CONFIRM_UNLOCK_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_CONFIRM_UNLOCK_RESPONSE", resourceCulture);
            }
        }
        
        public static string TXT_CONTACT_EMAIL_STATIC {
            get {
                return ResourceManager.GetString("TXT_CONTACT_EMAIL_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_CONTINUE_RESPONDING {
            get {
                return ResourceManager.GetString("TXT_CONTINUE_RESPONDING", resourceCulture);
            }
        }
        
        public static string TXT_COPIED_RESPONSE_TEMPLATE {
            get {
                return ResourceManager.GetString("TXT_COPIED_RESPONSE_TEMPLATE", resourceCulture);
            }
        }
        
        public static string TXT_COPY_MESSAGE_TO_CLIPBOARD {
            get {
                return ResourceManager.GetString("TXT_COPY_MESSAGE_TO_CLIPBOARD", resourceCulture);
            }
        }
        
        public static string TXT_COPY_RESPONSE_EB_ERROR {
            get {
                return ResourceManager.GetString("TXT_COPY_RESPONSE_EB_ERROR", resourceCulture);
            }
        }
        
        public static string TXT_COPY_RESPONSE_EB_VALUE_WITH_URL {
            get {
                return ResourceManager.GetString("TXT_COPY_RESPONSE_EB_VALUE_WITH_URL", resourceCulture);
            }
        }
        
        public static string TXT_COPY_REVIEW_BTN {
            get {
                return ResourceManager.GetString("TXT_COPY_REVIEW_BTN", resourceCulture);
            }
        }
        
        public static string TXT_COVERLETTER_TEMPLATE_STATIC {
            get {
                return ResourceManager.GetString("TXT_COVERLETTER_TEMPLATE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_CREATEDBY_STATIC {
            get {
                return ResourceManager.GetString("TXT_CREATEDBY_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_CRITICAL_ERROR {
            get {
                return ResourceManager.GetString("TXT_CRITICAL_ERROR", resourceCulture);
            }
        }
        
        public static string TXT_DAYS_AFTER_ISSUE {
            get {
                return ResourceManager.GetString("TXT_DAYS_AFTER_ISSUE", resourceCulture);
            }
        }
        
        public static string TXT_DEFAULT_INCOMING_CORRESPONDENCE_STORAGE_FOLDER_NAME {
            get {
                return ResourceManager.GetString("TXT_DEFAULT_INCOMING_CORRESPONDENCE_STORAGE_FOLDER_NAME", resourceCulture);
            }
        }
        
        public static string TXT_DEFAULT_INCOMING_RFI_DOCUMENTS_FOLDER_NAME {
            get {
                return ResourceManager.GetString("TXT_DEFAULT_INCOMING_RFI_DOCUMENTS_FOLDER_NAME", resourceCulture);
            }
        }
        
        public static string TXT_DEFAULT_OUTGOING_CORRESPONDENCE_STORAGE_FOLDER_NAME {
            get {
                return ResourceManager.GetString("TXT_DEFAULT_OUTGOING_CORRESPONDENCE_STORAGE_FOLDER_NAME", resourceCulture);
            }
        }
        
        public static string TXT_DEFAULT_OUTGOING_RFI_RESPONSES_FOLDER_NAME {
            get {
                return ResourceManager.GetString("TXT_DEFAULT_OUTGOING_RFI_RESPONSES_FOLDER_NAME", resourceCulture);
            }
        }
        
        public static string TXT_DEFAULT_SUBMITTAL_DATA_FOLDER_NAME {
            get {
                return ResourceManager.GetString("TXT_DEFAULT_SUBMITTAL_DATA_FOLDER_NAME", resourceCulture);
            }
        }
        
        public static string TXT_DEFAULT_TRANSMITTAL_RESPONSES_FOLDER_NAME {
            get {
                return ResourceManager.GetString("TXT_DEFAULT_TRANSMITTAL_RESPONSES_FOLDER_NAME", resourceCulture);
            }
        }
        
        public static string TXT_DELEGATE_MENU_SELECTION {
            get {
                return ResourceManager.GetString("TXT_DELEGATE_MENU_SELECTION", resourceCulture);
            }
        }
        
        public static string TXT_DELEGATE_RESPONSE_TITLE {
            get {
                return ResourceManager.GetString("TXT_DELEGATE_RESPONSE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DELETE_REJECTED_CHECKBOX {
            get {
                return ResourceManager.GetString("TXT_DELETE_REJECTED_CHECKBOX", resourceCulture);
            }
        }
        
        public static string TXT_DISPLAY_SEARCH_RESULTS_ALL {
            get {
                return ResourceManager.GetString("TXT_DISPLAY_SEARCH_RESULTS_ALL", resourceCulture);
            }
        }
        
        public static string TXT_DISPLAY_SEARCH_RESULTS_FOLDER {
            get {
                return ResourceManager.GetString("TXT_DISPLAY_SEARCH_RESULTS_FOLDER", resourceCulture);
            }
        }
        
        public static string TXT_DOC_CLOUD_DETAIL_POPUP_MENU {
            get {
                return ResourceManager.GetString("TXT_DOC_CLOUD_DETAIL_POPUP_MENU", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DETAIL_LIST_COL_ATTACHMENT {
            get {
                return ResourceManager.GetString("TXT_DOC_DETAIL_LIST_COL_ATTACHMENT", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DETAIL_LIST_COL_COMMENT {
            get {
                return ResourceManager.GetString("TXT_DOC_DETAIL_LIST_COL_COMMENT", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DETAIL_LIST_COL_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_DOC_DETAIL_LIST_COL_RECIPIENT", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DETAIL_LIST_COL_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_DOC_DETAIL_LIST_COL_RESPONSE", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DETAIL_POPUP_MENU {
            get {
                return ResourceManager.GetString("TXT_DOC_DETAIL_POPUP_MENU", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DTL_DIALOG_CAPTION {
            get {
                return ResourceManager.GetString("TXT_DOC_DTL_DIALOG_CAPTION", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DTL_DIALOG_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_DOC_DTL_DIALOG_RESPONSES", resourceCulture);
            }
        }
        
        public static string TXT_DOC_DTL_RESPONSE_LIST_LABEL {
            get {
                return ResourceManager.GetString("TXT_DOC_DTL_RESPONSE_LIST_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_EXCLUDE_REFERENCE {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_EXCLUDE_REFERENCE", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_OPEN_ATTACHMENT_FOLDER {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_OPEN_ATTACHMENT_FOLDER", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_OPEN_FOLDER {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_OPEN_FOLDER", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_OPEN_ITEM_DETAILS {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_OPEN_ITEM_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_REMOVE_BUTTON {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_REMOVE_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_REPLACE_DOCUMENT_WITH_VERSION {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_REPLACE_DOCUMENT_WITH_VERSION", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_RESTORE_REFERENCES {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_RESTORE_REFERENCES", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_REVIEW_DOCUMENT_IN_PDF_MARKUP {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_REVIEW_DOCUMENT_IN_PDF_MARKUP", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_VIEW_DOCUMENT {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_VIEW_DOCUMENT", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_VIEW_DOCUMENT_FROM_CLOUD {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_VIEW_DOCUMENT_FROM_CLOUD", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_VIEW_DOCUMENT_IN_PDF_MARKUP {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_VIEW_DOCUMENT_IN_PDF_MARKUP", resourceCulture);
            }
        }
        
        public static string TXT_DOC_MENU_VIEW_MARKUP {
            get {
                return ResourceManager.GetString("TXT_DOC_MENU_VIEW_MARKUP", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_ACK_DUE_DATE {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_ACK_DUE_DATE", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_CLASSIFICATION {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_CLASSIFICATION", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_CREATED {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_CREATED", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_EXTERNAL_ID {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_EXTERNAL_ID", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_ID {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_ID", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_ISSUED {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_ISSUED", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_PROGRESS {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_PROGRESS", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_PURPOSE {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_PURPOSE", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_RECIPIENTS {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_RECIPIENTS", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_RESPONSE_DUE_DATE {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_RESPONSE_DUE_DATE", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_SENDER {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_SENDER", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_SENT {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_SENT", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_STATUS {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_STATUS", resourceCulture);
            }
        }
        
        public static string TXT_DOCLIST_COL_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_DOCLIST_COL_SUBJECT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_ATTR_REQUIRED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_ATTR_REQUIRED_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_ATTR_REQUIRED_WARNING {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_ATTR_REQUIRED_WARNING", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_ATTR_REQUIRED_WARNING_WITH_LINK {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_ATTR_REQUIRED_WARNING_WITH_LINK", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_ATTR_VALIDATION_WARNING {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_ATTR_VALIDATION_WARNING", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_ATTR_VALIDATION_WARNING_WITH_LINK {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_ATTR_VALIDATION_WARNING_WITH_LINK", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_CONFLICTS_BETWEEN_PACKAGE_ITEMS_EXIST {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_CONFLICTS_BETWEEN_PACKAGE_ITEMS_EXIST", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_ERROR_ATTR {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_ERROR_ATTR", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_ERROR_ATTR_NO_ENV {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_ERROR_ATTR_NO_ENV", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_ERROR_DOC_CODE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_ERROR_DOC_CODE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_ERROR_DOC_CODE_LINE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_ERROR_DOC_CODE_LINE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_LIST_EMPTY {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_LIST_EMPTY", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_NO_CREATE_FOLDER_PERMISSIONS {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_NO_CREATE_FOLDER_PERMISSIONS", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OPEN_FOLDER_DESC {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OPEN_FOLDER_DESC", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OPEN_FOLDER_SHOW_IMPORTED {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OPEN_FOLDER_SHOW_IMPORTED", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_RFI_INCOMING {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_RFI_INCOMING", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_RFI_OUTGOING {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_RFI_OUTGOING", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_SUBMITTAL {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_SUBMITTAL", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_TRANSMITTAL {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OPEN_FOLDER_TITLE_TRANSMITTAL", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OVERWRITE_INFO {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OVERWRITE_INFO", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_OVERWRITE_TITLE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_OVERWRITE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_SAME_PROJECT_DESC {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_SAME_PROJECT_DESC", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_SATELLITES_MISMATCH {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_SATELLITES_MISMATCH", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_SCAN_REFS {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_SCAN_REFS", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_VERSION_CONFLICT {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_VERSION_CONFLICT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_VERSION_CONFLICT_REJECT {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_VERSION_CONFLICT_REJECT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_VERSION_CONFLICT_TITLE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_VERSION_CONFLICT_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_VERSION_IN_PACKAGE_CONFLICT {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_VERSION_IN_PACKAGE_CONFLICT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_VERSION_IN_PACKAGE_CONFLICT_REJECT {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_VERSION_IN_PACKAGE_CONFLICT_REJECT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_IMPORT_VERSION_TOO_LONG {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_IMPORT_VERSION_TOO_LONG", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_NAME_CONFLICT_INFO {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_NAME_CONFLICT_INFO", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_NAME_CONFLICT_TITLE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_NAME_CONFLICT_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_NOT_FOUND_CAN_BE_DELETED {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_NOT_FOUND_CAN_BE_DELETED", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_NOT_FOUND_NOT_IMPORTED {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_NOT_FOUND_NOT_IMPORTED", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_SELECT_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_SELECT_DLG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_WARNING_NO_ATTRS_DRAFT {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_WARNING_NO_ATTRS_DRAFT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_WARNING_NO_ATTRS_DRAFT_WITH_LINK {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_WARNING_NO_ATTRS_DRAFT_WITH_LINK", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_WARNING_NO_ATTRS_PROJECT {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_WARNING_NO_ATTRS_PROJECT", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENT_WARNING_NO_ATTRS_PROJECT_WITH_LINK {
            get {
                return ResourceManager.GetString("TXT_DOCUMENT_WARNING_NO_ATTRS_PROJECT_WITH_LINK", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_ATTACHMENTS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_ATTACHMENTS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_COMMENTS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_COMMENTS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_DESCRIPTION_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_DESCRIPTION_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_FILENAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_FILENAME_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_RESPONSES_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_RESPONSES_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_STATE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_STATE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_TOOLTIP_CLOUD {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_TOOLTIP_CLOUD", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_TOOLTIP_EXCLUDED {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_TOOLTIP_EXCLUDED", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_TOOLTIP_REMOVED {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_TOOLTIP_REMOVED", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_TOOLTIP_TITLE {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_TOOLTIP_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMENTSCTRL_VERSION_COLUMN {
            get {
                return ResourceManager.GetString("TXT_DOCUMENTSCTRL_VERSION_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_DOCUMETS_ARE_MISSING {
            get {
                return ResourceManager.GetString("TXT_DOCUMETS_ARE_MISSING", resourceCulture);
            }
        }
        
        public static string TXT_DOWNLOAD_PACKAGE_BUTTON {
            get {
                return ResourceManager.GetString("TXT_DOWNLOAD_PACKAGE_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_EXISTS_DESCRIPTION {
            get {
                return ResourceManager.GetString("TXT_DRAFT_EXISTS_DESCRIPTION", resourceCulture);
            }
        }
    }
}
