namespace Bentley.Deliverables.Common.Properties {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    public partial class Resources {
        
        public static string TXT_MSG_MISSING_REFERENCES_COUNT {
            get {
                return ResourceManager.GetString("TXT_MSG_MISSING_REFERENCES_COUNT", resourceCulture);
            }
        }
        
        public static string TXT_MSG_REFERENCES_ADD {
            get {
                return ResourceManager.GetString("TXT_MSG_REFERENCES_ADD", resourceCulture);
            }
        }

        public static string TXT_MSG_REFERENCES_REMOVE {
            get {
                return ResourceManager.GetString("TXT_MSG_REFERENCES_REMOVE", resourceCulture);
            }
        }

        public static string TXT_MULTILINE_EDIT_DIALOG_INFO {
            get {
                return ResourceManager.GetString("TXT_MULTILINE_EDIT_DIALOG_INFO", resourceCulture);
            }
        }

        public static string TXT_MY_RESPONSE_ATTACHMENTS_LABEL {
            get {
                return ResourceManager.GetString("TXT_MY_RESPONSE_ATTACHMENTS_LABEL", resourceCulture);
            }
        }

        public static string TXT_MY_RESPONSE_COMMENT_LABEL {
            get {
                return ResourceManager.GetString("TXT_MY_RESPONSE_COMMENT_LABEL", resourceCulture);
            }
        }

        public static string TXT_MY_RESPONSE_LABEL {
            get {
                return ResourceManager.GetString("TXT_MY_RESPONSE_LABEL", resourceCulture);
            }
        }

        public static string TXT_NEW_FOLDER {
            get {
                return ResourceManager.GetString("TXT_NEW_FOLDER", resourceCulture);
            }
        }

        public static string TXT_NEW_FOLDER_BUTTON {
            get {
                return ResourceManager.GetString("TXT_NEW_FOLDER_BUTTON", resourceCulture);
            }
        }

        public static string TXT_NEW_FOLDER_FMT {
            get {
                return ResourceManager.GetString("TXT_NEW_FOLDER_FMT", resourceCulture);
            }
        }

        public static string TXT_NEW_VERSION_INFO {
            get {
                return ResourceManager.GetString("TXT_NEW_VERSION_INFO", resourceCulture);
            }
        }

        public static string TXT_NO_ACCESS {
            get {
                return ResourceManager.GetString("TXT_NO_ACCESS", resourceCulture);
            }
        }

        public static string TXT_NO_ACCESS_FOR_THIS_PROJECT {
            get {
                return ResourceManager.GetString("TXT_NO_ACCESS_FOR_THIS_PROJECT", resourceCulture);
            }
        }

        public static string TXT_NO_ADDITIONAL_RESPONDERS {
            get {
                return ResourceManager.GetString("TXT_NO_ADDITIONAL_RESPONDERS", resourceCulture);
            }
        }

        public static string TXT_NO_ADDITIONAL_REVIEWERS {
            get {
                return ResourceManager.GetString("TXT_NO_ADDITIONAL_REVIEWERS", resourceCulture);
            }
        }

        public static string TXT_NO_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_NO_ATTACHMENTS", resourceCulture);
            }
        }

        public static string TXT_NO_COMMENTS {
            get {
                return ResourceManager.GetString("TXT_NO_COMMENTS", resourceCulture);
            }
        }

        public static string TXT_NO_FINAL_STATUS_PERMISSIONS {
            get {
                return ResourceManager.GetString("TXT_NO_FINAL_STATUS_PERMISSIONS", resourceCulture);
            }
        }

        public static string TXT_NO_PACKAGES_TO_EXPORT {
            get {
                return ResourceManager.GetString("TXT_NO_PACKAGES_TO_EXPORT", resourceCulture);
            }
        }

        public static string TXT_NO_PURPOSE_SET {
            get {
                return ResourceManager.GetString("TXT_NO_PURPOSE_SET", resourceCulture);
            }
        }

        public static string TXT_NO_RIGHT {
            get {
                return ResourceManager.GetString("TXT_NO_RIGHT", resourceCulture);
            }
        }

        public static string TXT_NOT_AVAILABLE {
            get {
                return ResourceManager.GetString("TXT_NOT_AVAILABLE", resourceCulture);
            }
        }

        public static string TXT_NOT_LOGGED_IN {
            get {
                return ResourceManager.GetString("TXT_NOT_LOGGED_IN", resourceCulture);
            }
        }

        public static string TXT_NOT_SYNCHRONIZED_ERROR {
            get {
                return ResourceManager.GetString("TXT_NOT_SYNCHRONIZED_ERROR", resourceCulture);
            }
        }

        public static string TXT_NOTES_REJECTED_STATIC {
            get {
                return ResourceManager.GetString("TXT_NOTES_REJECTED_STATIC", resourceCulture);
            }
        }

        public static string TXT_NOTES_STATIC {
            get {
                return ResourceManager.GetString("TXT_NOTES_STATIC", resourceCulture);
            }
        }

        public static string TXT_NOTIFIED_VIA_EMAIL_MSG_HEADER {
            get {
                return ResourceManager.GetString("TXT_NOTIFIED_VIA_EMAIL_MSG_HEADER", resourceCulture);
            }
        }
        
        public static string TXT_NOTIFIED_VIA_EMAIL_MSG_TEXT {
            get {
                return ResourceManager.GetString("TXT_NOTIFIED_VIA_EMAIL_MSG_TEXT", resourceCulture);
            }
        }
        
        public static string TXT_NOTIFIED_VIA_EMAIL_TITLE {
            get {
                return ResourceManager.GetString("TXT_NOTIFIED_VIA_EMAIL_TITLE", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_ADD_RECIPIENTS_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_ADD_RECIPIENTS_DLG_TITLE", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_BTN_ADD {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_BTN_ADD", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_BTN_SEND {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_BTN_SEND", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_BTN_TO {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_BTN_TO", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_COMMENT {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_COMMENT", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_DESCRIPTION {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_DESCRIPTION", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_MAX_LENGTH_NOTE {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_MAX_LENGTH_NOTE", resourceCulture);
            }
        }

        public static string TXT_NOTIFY_VIA_EMAIL_NOTE {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_NOTIFY_VIA_EMAIL_TITLE {
            get {
                return ResourceManager.GetString("TXT_NOTIFY_VIA_EMAIL_TITLE", resourceCulture);
            }
        }

        public static string TXT_NUM_ACKS {
            get {
                return ResourceManager.GetString("TXT_NUM_ACKS", resourceCulture);
            }
        }

        public static string TXT_NUM_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_NUM_RESPONSES", resourceCulture);
            }
        }

        public static string TXT_NUM_RESPONSES_OPTIONAL {
            get {
                return ResourceManager.GetString("TXT_NUM_RESPONSES_OPTIONAL", resourceCulture);
            }
        }

        public static string TXT_OPEN_BTN {
            get {
                return ResourceManager.GetString("TXT_OPEN_BTN", resourceCulture);
            }
        }

        public static string TXT_OPEN_FROM_CLOUD_DIALOG_DO_NOT_SHOW {
            get {
                return ResourceManager.GetString("TXT_OPEN_FROM_CLOUD_DIALOG_DO_NOT_SHOW", resourceCulture);
            }
        }

        public static string TXT_OPEN_FROM_CLOUD_DIALOG_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_OPEN_FROM_CLOUD_DIALOG_SUBTITLE", resourceCulture);
            }
        }

        public static string TXT_OPEN_FROM_CLOUD_DIALOG_TEXT_SB_ACK_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_OPEN_FROM_CLOUD_DIALOG_TEXT_SB_ACK_REQUIRED", resourceCulture);
            }
        }

        public static string TXT_OPEN_FROM_CLOUD_DIALOG_TEXT_SB_IMPORT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_OPEN_FROM_CLOUD_DIALOG_TEXT_SB_IMPORT_REQUIRED", resourceCulture);
            }
        }

        public static string TXT_OPEN_FROM_CLOUD_DIALOG_TEXT_SB_RECIPIENT_MUST_IMPORT {
            get {
                return ResourceManager.GetString("TXT_OPEN_FROM_CLOUD_DIALOG_TEXT_SB_RECIPIENT_MUST_IMPORT", resourceCulture);
            }
        }
        
        public static string TXT_OPEN_FROM_CLOUD_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_OPEN_FROM_CLOUD_DIALOG_TITLE", resourceCulture);
            }
        }

        public static string TXT_OPEN_NOT_ACCESSIBLE_CONFIDENTIAL_PACKAGE {
            get {
                return ResourceManager.GetString("TXT_OPEN_NOT_ACCESSIBLE_CONFIDENTIAL_PACKAGE", resourceCulture);
            }
        }

        public static string TXT_OPTIONAL_COUNT {
            get {
                return ResourceManager.GetString("TXT_OPTIONAL_COUNT", resourceCulture);
            }
        }

        public static string TXT_OUT_OF_RANGE {
            get {
                return ResourceManager.GetString("TXT_OUT_OF_RANGE", resourceCulture);
            }
        }

        public static string TXT_PACKAGE_DOWNLOAD_IS_NOT_READY {
            get {
                return ResourceManager.GetString("TXT_PACKAGE_DOWNLOAD_IS_NOT_READY", resourceCulture);
            }
        }

        public static string TXT_PACKAGE_REJECTED_NOTIFICATION_LABEL {
            get {
                return ResourceManager.GetString("TXT_PACKAGE_REJECTED_NOTIFICATION_LABEL", resourceCulture);
            }
        }

        public static string TXT_PARTICIPANT_SYNC_SAVED_WITH_NEWER {
            get {
                return ResourceManager.GetString("TXT_PARTICIPANT_SYNC_SAVED_WITH_NEWER", resourceCulture);
            }
        }

        public static string TXT_PATH_TOO_LONG {
            get {
                return ResourceManager.GetString("TXT_PATH_TOO_LONG", resourceCulture);
            }
        }

        public static string TXT_PDF_MARKUP_OPEN_AGAIN {
            get {
                return ResourceManager.GetString("TXT_PDF_MARKUP_OPEN_AGAIN", resourceCulture);
            }
        }

        public static string TXT_PERMISSION_GRANTED {
            get {
                return ResourceManager.GetString("TXT_PERMISSION_GRANTED", resourceCulture);
            }
        }

        public static string TXT_PERMISSION_REVOKED {
            get {
                return ResourceManager.GetString("TXT_PERMISSION_REVOKED", resourceCulture);
            }
        }

        public static string TXT_PERMISSIONS_EVERYONE {
            get {
                return ResourceManager.GetString("TXT_PERMISSIONS_EVERYONE", resourceCulture);
            }
        }

        public static string TXT_PLEASE_WAIT {
            get {
                return ResourceManager.GetString("TXT_PLEASE_WAIT", resourceCulture);
            }
        }

        public static string TXT_PLEASEWAIT_ISSUE_COVER_LETTER {
            get {
                return ResourceManager.GetString("TXT_PLEASEWAIT_ISSUE_COVER_LETTER", resourceCulture);
            }
        }

        public static string TXT_PRELIMRESP_STATIC {
            get {
                return ResourceManager.GetString("TXT_PRELIMRESP_STATIC", resourceCulture);
            }
        }

        public static string TXT_PREPARING_TO_ISSUE {
            get {
                return ResourceManager.GetString("TXT_PREPARING_TO_ISSUE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_COMMENT {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_COMMENT", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_ID {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_ID", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_ISSUE_DATE {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_ISSUE_DATE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_MARKUPS {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_MARKUPS", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_PURPOSE {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_PURPOSE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_RECIPIENT", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_RESPONSE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_RESPONSE_DATE {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_RESPONSE_DATE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_RESPONSE_TRN {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_RESPONSE_TRN", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_RESPONSES", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_COLUMN_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_COLUMN_SUBJECT", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_ERROR_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_ERROR_MESSAGE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_LABEL_PACKAGES {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_LABEL_PACKAGES", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_LABEL_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_LABEL_RESPONSES", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_PANE_TIMEOUT_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_PANE_TIMEOUT_MESSAGE", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_RSP_MENU_OPEN {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_RSP_MENU_OPEN", resourceCulture);
            }
        }

        public static string TXT_PREVIEW_RSP_MENU_OPEN_RESP {
            get {
                return ResourceManager.GetString("TXT_PREVIEW_RSP_MENU_OPEN_RESP", resourceCulture);
            }
        }

        public static string TXT_PROJECT_NAME_CANTBEAMPTY {
            get {
                return ResourceManager.GetString("TXT_PROJECT_NAME_CANTBEAMPTY", resourceCulture);
            }
        }

        public static string TXT_PROJECT_STATIC {
            get {
                return ResourceManager.GetString("TXT_PROJECT_STATIC", resourceCulture);
            }
        }

        public static string TXT_PROMPT_DRAFT_MODIFIED_CLOSE {
            get {
                return ResourceManager.GetString("TXT_PROMPT_DRAFT_MODIFIED_CLOSE", resourceCulture);
            }
        }

        public static string TXT_PROMPT_DRAFT_RFI_MODIFIED_CLOSE {
            get {
                return ResourceManager.GetString("TXT_PROMPT_DRAFT_RFI_MODIFIED_CLOSE", resourceCulture);
            }
        }

        public static string TXT_PROMPT_FORWARDED_COPY_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_PROMPT_FORWARDED_COPY_RESPONSES", resourceCulture);
            }
        }

        public static string TXT_PROMPT_INC_RFI_MODIFIED_CLOSE {
            get {
                return ResourceManager.GetString("TXT_PROMPT_INC_RFI_MODIFIED_CLOSE", resourceCulture);
            }
        }

        public static string TXT_PROMPT_MODIFIED_CLOSE_SAVE {
            get {
                return ResourceManager.GetString("TXT_PROMPT_MODIFIED_CLOSE_SAVE", resourceCulture);
            }
        }

        public static string TXT_PROMPT_SUBMITTAL_MODIFIED_CLOSE {
            get {
                return ResourceManager.GetString("TXT_PROMPT_SUBMITTAL_MODIFIED_CLOSE", resourceCulture);
            }
        }

        public static string TXT_PROP_DLG_RECALL_REASON {
            get {
                return ResourceManager.GetString("TXT_PROP_DLG_RECALL_REASON", resourceCulture);
            }
        }

        public static string TXT_PROP_DLG_REJECT_REASON {
            get {
                return ResourceManager.GetString("TXT_PROP_DLG_REJECT_REASON", resourceCulture);
            }
        }

        public static string TXT_PROP_DOWNLOAD_DISABLED_ACK_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_DOWNLOAD_DISABLED_ACK_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_DOWNLOAD_DISABLED_ADMIN_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_DOWNLOAD_DISABLED_ADMIN_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_DOWNLOAD_DISABLED_ALL_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_DOWNLOAD_DISABLED_ALL_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_DOWNLOAD_DISABLED_RECALLED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_DOWNLOAD_DISABLED_RECALLED_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_DOWNLOAD_DISABLED_RFI_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_DOWNLOAD_DISABLED_RFI_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_CLASSIFICATIONs_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_CLASSIFICATIONs_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_COMMENTS_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_COMMENTS_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_COVER_LETTER_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_COVER_LETTER_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_ISSUE_DATE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_ISSUE_DATE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_ISSUED_BY_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_ISSUED_BY_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_PROP_GEN_PROJECT_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_PROJECT_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_PURPOSE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_PURPOSE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_RFI_ID_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_RFI_ID_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_SUBJECT_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_SUBJECT_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_SUBMITTAL_ID_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_SUBMITTAL_ID_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_GEN_TRANSMITTAL_ID_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_GEN_TRANSMITTAL_ID_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_ACK_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_ACK_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_ADMIN_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_ADMIN_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_ALL_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_ALL_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_RECALLED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_RECALLED_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_REJECTED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_REJECTED_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_RFI_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_RFI_TOOLTIP", resourceCulture);
            }
        }

        public static string TXT_PROP_IMPORT_DISABLED_STORAGE_FOLDER_MISSING {
            get {
                return ResourceManager.GetString("TXT_PROP_IMPORT_DISABLED_STORAGE_FOLDER_MISSING", resourceCulture);
            }
        }

        public static string TXT_PROP_RSP_LAST_RECV_DATE {
            get {
                return ResourceManager.GetString("TXT_PROP_RSP_LAST_RECV_DATE", resourceCulture);
            }
        }

        public static string TXT_PROP_RSP_RECIPIENT_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_RSP_RECIPIENT_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_ACK_DUE_DATE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_ACK_DUE_DATE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_ACK_REMINDER_NONE {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_ACK_REMINDER_NONE", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_ACKNOWLEDGEMENT_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_ACKNOWLEDGEMENT_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_ISSUE_DATE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_ISSUE_DATE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_ISSUE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_ISSUE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_ISSUE_REMINDER_NONE {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_ISSUE_REMINDER_NONE", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_REMINDER_SEND_DATE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_REMINDER_SEND_DATE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_REMINDER_SENT_DATE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_REMINDER_SENT_DATE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_RESPONSE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_RESPONSE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_RSP_DUE_DATE_LABEL {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_RSP_DUE_DATE_LABEL", resourceCulture);
            }
        }

        public static string TXT_PROP_SCHED_RSP_REMINDER_NONE {
            get {
                return ResourceManager.GetString("TXT_PROP_SCHED_RSP_REMINDER_NONE", resourceCulture);
            }
        }

        public static string TXT_PURPOSE_NAME_ALREADY_TAKEN {
            get {
                return ResourceManager.GetString("TXT_PURPOSE_NAME_ALREADY_TAKEN", resourceCulture);
            }
        }

        public static string TXT_PURPOSE_STATIC {
            get {
                return ResourceManager.GetString("TXT_PURPOSE_STATIC", resourceCulture);
            }
        }

        public static string TXT_QUESTION_STATIC {
            get {
                return ResourceManager.GetString("TXT_QUESTION_STATIC", resourceCulture);
            }
        }

        public static string TXT_RECIP_INVITE_REJECTED {
            get {
                return ResourceManager.GetString("TXT_RECIP_INVITE_REJECTED", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_ALREADY_INVITED {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_ALREADY_INVITED", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_ALREADY_INVITED_EXTERNAL {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_ALREADY_INVITED_EXTERNAL", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_ALREADY_INVITED_INTERNAL {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_ALREADY_INVITED_INTERNAL", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_ALREADY_INVITED_PENDING {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_ALREADY_INVITED_PENDING", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_ALREADY_INVITED_TITLE {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_ALREADY_INVITED_TITLE", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_DELEGATED_TO {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_DELEGATED_TO", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_DELEGATED_TO_PARENTHESES {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_DELEGATED_TO_PARENTHESES", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_FROM_DXM {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_FROM_DXM", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_INVITE_DELETED {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_INVITE_DELETED", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_INVITE_PENDING_DRAFT {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_INVITE_PENDING_DRAFT", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_INVITE_PENDING_OUTGOING {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_INVITE_PENDING_OUTGOING", resourceCulture);
            }
        }

        public static string TXT_RECIPIENT_INVITE_REJECTED {
            get {
                return ResourceManager.GetString("TXT_RECIPIENT_INVITE_REJECTED", resourceCulture);
            }
        }

        public static string TXT_RECIPIENTS_SHOW_ALL {
            get {
                return ResourceManager.GetString("TXT_RECIPIENTS_SHOW_ALL", resourceCulture);
            }
        }

        public static string TXT_RECIPIENTS_SHOW_EXTERNAL {
            get {
                return ResourceManager.GetString("TXT_RECIPIENTS_SHOW_EXTERNAL", resourceCulture);
            }
        }

        public static string TXT_RECIPIENTS_SHOW_INTERNAL {
            get {
                return ResourceManager.GetString("TXT_RECIPIENTS_SHOW_INTERNAL", resourceCulture);
            }
        }

        public static string TXT_RECIPINTS_SELECTION_ALL {
            get {
                return ResourceManager.GetString("TXT_RECIPINTS_SELECTION_ALL", resourceCulture);
            }
        }

        public static string TXT_REFERENCES_NOT_FOUND_CAN_BE_DELETED {
            get {
                return ResourceManager.GetString("TXT_REFERENCES_NOT_FOUND_CAN_BE_DELETED", resourceCulture);
            }
        }

        public static string TXT_REJECT_ANSW_RFI_INFO {
            get {
                return ResourceManager.GetString("TXT_REJECT_ANSW_RFI_INFO", resourceCulture);
            }
        }
    }
}
