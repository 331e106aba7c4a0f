namespace Bentley.Deliverables.Common.Properties {
    public partial class Resources {
        
        public static string TXT_DRAFT_EXISTS_LINE2 {
            get {
                return ResourceManager.GetString("TXT_DRAFT_EXISTS_LINE2", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_RESPONSE_PAGE_ATTACHMENTS_STORE_STATIC {
            get {
                return ResourceManager.GetString("TXT_DRAFT_RESPONSE_PAGE_ATTACHMENTS_STORE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_RESPONSE_PAGE_NORESPONSES {
            get {
                return ResourceManager.GetString("TXT_DRAFT_RESPONSE_PAGE_NORESPONSES", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_COMPLETE {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_COMPLETE", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_FAILED {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_FAILED", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_ONGOING {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_ONGOING", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_REVIEWEDREJECTED {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_REVIEWEDREJECTED", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_SAVED {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_SAVED", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_TOREVIEW {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_TOREVIEW", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_STATUS_UNDERREVIEW {
            get {
                return ResourceManager.GetString("TXT_DRAFT_STATUS_UNDERREVIEW", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_VERSION_NEW_CHANGED_DOCUMENTS {
            get {
                return ResourceManager.GetString("TXT_DRAFT_VERSION_NEW_CHANGED_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string TXT_DRAFT_VERSION_NEW_CHANGED_DOCUMENTS_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_DRAFT_VERSION_NEW_CHANGED_DOCUMENTS_DLG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DRAFTS_OPEN_FOLDER {
            get {
                return ResourceManager.GetString("TXT_DRAFTS_OPEN_FOLDER", resourceCulture);
            }
        }
        
        public static string TXT_DUEDATE_INVALID {
            get {
                return ResourceManager.GetString("TXT_DUEDATE_INVALID", resourceCulture);
            }
        }
        
        public static string TXT_DXM_HAS_BEEN_CHANGED_TITLE {
            get {
                return ResourceManager.GetString("TXT_DXM_HAS_BEEN_CHANGED_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_DXM_HAS_BEEN_REMOVED {
            get {
                return ResourceManager.GetString("TXT_DXM_HAS_BEEN_REMOVED", resourceCulture);
            }
        }
        
        public static string TXT_DXM_INFO_TOOLTIP_TEXT {
            get {
                return ResourceManager.GetString("TXT_DXM_INFO_TOOLTIP_TEXT", resourceCulture);
            }
        }
        
        public static string TXT_DXM_ROW_HAS_BEEN_CHANGED {
            get {
                return ResourceManager.GetString("TXT_DXM_ROW_HAS_BEEN_CHANGED", resourceCulture);
            }
        }
        
        public static string TXT_DXM_ROW_HAS_BEEN_DELETED {
            get {
                return ResourceManager.GetString("TXT_DXM_ROW_HAS_BEEN_DELETED", resourceCulture);
            }
        }
        
        public static string TXT_DXM_ROW_STATIC {
            get {
                return ResourceManager.GetString("TXT_DXM_ROW_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_DXM_RULE_IS_NOT_VALID {
            get {
                return ResourceManager.GetString("TXT_DXM_RULE_IS_NOT_VALID", resourceCulture);
            }
        }
        
        public static string TXT_EB_MULTISELECT_COL_CODE {
            get {
                return ResourceManager.GetString("TXT_EB_MULTISELECT_COL_CODE", resourceCulture);
            }
        }
        
        public static string TXT_EB_MULTISELECT_COL_NAME {
            get {
                return ResourceManager.GetString("TXT_EB_MULTISELECT_COL_NAME", resourceCulture);
            }
        }
        
        public static string TXT_EB_MULTISELECT_REPOSITORY {
            get {
                return ResourceManager.GetString("TXT_EB_MULTISELECT_REPOSITORY", resourceCulture);
            }
        }
        
        public static string TXT_ENTER_BETWEEN {
            get {
                return ResourceManager.GetString("TXT_ENTER_BETWEEN", resourceCulture);
            }
        }
        
        public static string TXT_ENV_NAME {
            get {
                return ResourceManager.GetString("TXT_ENV_NAME", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ACK_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_ERR_ACK_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_ERR_CANCELATION_TOKEN_REGISTER_FAILED {
            get {
                return ResourceManager.GetString("TXT_ERR_CANCELATION_TOKEN_REGISTER_FAILED", resourceCulture);
            }
        }
        
        public static string TXT_ERR_CANCELATION_TOKEN_UNREGISTER_FAILED {
            get {
                return ResourceManager.GetString("TXT_ERR_CANCELATION_TOKEN_UNREGISTER_FAILED", resourceCulture);
            }
        }
        
        public static string TXT_ERR_CV_GEN_FAILED_TITLE {
            get {
                return ResourceManager.GetString("TXT_ERR_CV_GEN_FAILED_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ENV_ATTR_NOT_FOUND {
            get {
                return ResourceManager.GetString("TXT_ERR_ENV_ATTR_NOT_FOUND", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ENVIRONMENT_NO_COLUMNS {
            get {
                return ResourceManager.GetString("TXT_ERR_ENVIRONMENT_NO_COLUMNS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ENVIRONMENT_NOT_FOUND_CONTINUE {
            get {
                return ResourceManager.GetString("TXT_ERR_ENVIRONMENT_NOT_FOUND_CONTINUE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ENVIRONMENT_NOT_FOUND_SET {
            get {
                return ResourceManager.GetString("TXT_ERR_ENVIRONMENT_NOT_FOUND_SET", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_CANCEL {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_CANCEL", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_ACCEPT_ANSWER_RFI {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_ACCEPT_ANSWER_RFI", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_CANCEL_ISSUE_TRANSMITTAL {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_CANCEL_ISSUE_TRANSMITTAL", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_CHECK_ISSUE_STATUS_TRANSMITTAL {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_CHECK_ISSUE_STATUS_TRANSMITTAL", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_CONFIRM_COVERLETTER {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_CONFIRM_COVERLETTER", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_CONFIRM_RFI {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_CONFIRM_RFI", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_DOWNLOAD_COVERLETTER {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_DOWNLOAD_COVERLETTER", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_DOWNLOAD_FILE {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_DOWNLOAD_FILE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_DOWNLOAD_FILES {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_DOWNLOAD_FILES", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_DOWNLOAD_PACKAGE_FILE {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_DOWNLOAD_PACKAGE_FILE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_EXPORT_PACKAGES {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_EXPORT_PACKAGES", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_IMPORT_PACKAGE {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_IMPORT_PACKAGE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_ISSUE_RFI {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_ISSUE_RFI", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_ISSUE_TRANSMITTAL {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_ISSUE_TRANSMITTAL", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_OPEN_DRAFT_IN_PROGRESS {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_OPEN_DRAFT_IN_PROGRESS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_OPEN_DRAFT_RFI_IN_PROGRESS {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_OPEN_DRAFT_RFI_IN_PROGRESS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_REJECT_ANSWER_RFI {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_REJECT_ANSWER_RFI", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_REJECT_DRAFT {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_REJECT_DRAFT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_REJECT_PACKAGE {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_REJECT_PACKAGE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_REJECT_RFI {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_REJECT_RFI", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_SEND {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_SEND", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_SEND_SERVER {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_SEND_SERVER", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FAILED_TO_UPLOAD_FILES {
            get {
                return ResourceManager.GetString("TXT_ERR_FAILED_TO_UPLOAD_FILES", resourceCulture);
            }
        }
        
        public static string TXT_ERR_FIELD_DAYS_AFTER_ISSUE_IS_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_ERR_FIELD_DAYS_AFTER_ISSUE_IS_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_ERR_IMPORT_FINAL_STATUS {
            get {
                return ResourceManager.GetString("TXT_ERR_IMPORT_FINAL_STATUS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_DATE_ACK_LATER_ISSUE {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_DATE_ACK_LATER_ISSUE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_DATE_ACK_LATER_RSP {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_DATE_ACK_LATER_RSP", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_DATE_PAST {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_DATE_PAST", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_DATE_RESP_DXM {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_DATE_RESP_DXM", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_DATE_RESP_LATER_ISSUE {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_DATE_RESP_LATER_ISSUE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_DATE_VALUE {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_DATE_VALUE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_ENVIRONMENT {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_ENVIRONMENT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_REMINDER_PAST {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_REMINDER_PAST", resourceCulture);
            }
        }
        
        public static string TXT_ERR_INVALID_RESPOSE_TYPES {
            get {
                return ResourceManager.GetString("TXT_ERR_INVALID_RESPOSE_TYPES", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_DUPLICATE_DOCUMENT_NAME {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_DUPLICATE_DOCUMENT_NAME", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_DUPLICATE_FILE {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_DUPLICATE_FILE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_DX_MISMATCHED_RECIPIENTS {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_DX_MISMATCHED_RECIPIENTS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_DX_PENDING_ADVISOR_INVITE {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_DX_PENDING_ADVISOR_INVITE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_DX_PENDING_CONSOLIDATOR_INVITE {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_DX_PENDING_CONSOLIDATOR_INVITE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_DX_RECIPIENT_AS_ADVISOR {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_DX_RECIPIENT_AS_ADVISOR", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_DX_RECIPIENTS {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_DX_RECIPIENTS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_DX_RECIPIENTS_NOLIST {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_DX_RECIPIENTS_NOLIST", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_FAILED_RECIPIENTS {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_FAILED_RECIPIENTS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_MISSING_FILE {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_MISSING_FILE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_ISSUE_MISSING_PW_DOC {
            get {
                return ResourceManager.GetString("TXT_ERR_ISSUE_MISSING_PW_DOC", resourceCulture);
            }
        }
        
        public static string TXT_ERR_MESSAGE_DATE_ACK_LATER_RSP {
            get {
                return ResourceManager.GetString("TXT_ERR_MESSAGE_DATE_ACK_LATER_RSP", resourceCulture);
            }
        }
        
        public static string TXT_ERR_MISSING_DOCUMENTS {
            get {
                return ResourceManager.GetString("TXT_ERR_MISSING_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_MISSING_DOCUMENTS_REVISE {
            get {
                return ResourceManager.GetString("TXT_ERR_MISSING_DOCUMENTS_REVISE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_MISSING_DOCUMENTS_REVISE_TITLE {
            get {
                return ResourceManager.GetString("TXT_ERR_MISSING_DOCUMENTS_REVISE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NO_CLASSIFICATION {
            get {
                return ResourceManager.GetString("TXT_ERR_NO_CLASSIFICATION", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NO_DOCUMENT {
            get {
                return ResourceManager.GetString("TXT_ERR_NO_DOCUMENT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NO_PURPOSE {
            get {
                return ResourceManager.GetString("TXT_ERR_NO_PURPOSE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NO_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_ERR_NO_RECIPIENT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NO_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_ERR_NO_SUBJECT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NOTFOUND_DESC {
            get {
                return ResourceManager.GetString("TXT_ERR_NOTFOUND_DESC", resourceCulture);
            }
        }
        
        public static string TXT_ERR_NOTFOUND_TITLE {
            get {
                return ResourceManager.GetString("TXT_ERR_NOTFOUND_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_REASON_TOO_LONG {
            get {
                return ResourceManager.GetString("TXT_ERR_REASON_TOO_LONG", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RESP_DUE_DATE_DXM {
            get {
                return ResourceManager.GetString("TXT_ERR_RESP_DUE_DATE_DXM", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RESPONSE_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_ERR_RESPONSE_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_ANSWER_REQUIRED_DETAILS {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_ANSWER_REQUIRED_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_ANSWER_REQUIRED_DETAILS_APPROVE {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_ANSWER_REQUIRED_DETAILS_APPROVE", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_NO_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_NO_RECIPIENT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_NO_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_NO_SUBJECT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_QUESTION_EMPTY {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_QUESTION_EMPTY", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_QUESTION_REQUIRED_DETAILS {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_QUESTION_REQUIRED_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_ERR_RFI_REJECTED_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_ERR_RFI_REJECTED_RECIPIENT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_TOO_LONG_COMMENT {
            get {
                return ResourceManager.GetString("TXT_ERR_TOO_LONG_COMMENT", resourceCulture);
            }
        }
        
        public static string TXT_ERR_TR_REJECTED_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_ERR_TR_REJECTED_RECIPIENT", resourceCulture);
            }
        }
        
        public static string TXT_ERROR_RFI_DELEGATION_RECIPIENT_FROM_DIFFERENT_PROJECT {
            get {
                return ResourceManager.GetString("TXT_ERROR_RFI_DELEGATION_RECIPIENT_FROM_DIFFERENT_PROJECT", resourceCulture);
            }
        }
        
        public static string TXT_EXPORT_PACKAGES {
            get {
                return ResourceManager.GetString("TXT_EXPORT_PACKAGES", resourceCulture);
            }
        }
        
        public static string TXT_FAILED_TO_RETRIEVE_PACKAGE_ISSUE_STATUS {
            get {
                return ResourceManager.GetString("TXT_FAILED_TO_RETRIEVE_PACKAGE_ISSUE_STATUS", resourceCulture);
            }
        }
        
        public static string TXT_FIELD_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_FIELD_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_CHECK_APPLYTOALL {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_CHECK_APPLYTOALL", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_COMMENT_NEWFOLDER {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_COMMENT_NEWFOLDER", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_COMMENT_REPLACE {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_COMMENT_REPLACE", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_COMMENT_SKIP {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_COMMENT_SKIP", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_INFO {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_INFO", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_RADIO_NEWFOLDER {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_RADIO_NEWFOLDER", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_RADIO_REPLACE {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_RADIO_REPLACE", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_RADIO_SKIP {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_RADIO_SKIP", resourceCulture);
            }
        }
        
        public static string TXT_FILE_CONFLICT_TITLE {
            get {
                return ResourceManager.GetString("TXT_FILE_CONFLICT_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_FILE_SELECT_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_FILE_SELECT_DLG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_FILES_NOT_IN_PW {
            get {
                return ResourceManager.GetString("TXT_FILES_NOT_IN_PW", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_ALL {
            get {
                return ResourceManager.GetString("TXT_FILTER_ALL", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_ALL_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_FILTER_ALL_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_ALL_NOT_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_FILTER_ALL_NOT_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_ALL_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_FILTER_ALL_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_ASSIGNED_TO_ME {
            get {
                return ResourceManager.GetString("TXT_FILTER_ASSIGNED_TO_ME", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_ASSIGNED_TO_ME_NOT_RESPONDED {
            get {
                return ResourceManager.GetString("TXT_FILTER_ASSIGNED_TO_ME_NOT_RESPONDED", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_FILTER_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_CREATED_BY_ME {
            get {
                return ResourceManager.GetString("TXT_FILTER_CREATED_BY_ME", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_CREATED_OR_ISSUED_BY_ME {
            get {
                return ResourceManager.GetString("TXT_FILTER_CREATED_OR_ISSUED_BY_ME", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_INCLUDE_ARCHIVED {
            get {
                return ResourceManager.GetString("TXT_FILTER_INCLUDE_ARCHIVED", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_PACKAGES_TITLE {
            get {
                return ResourceManager.GetString("TXT_FILTER_PACKAGES_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_DRAFTS {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_DRAFTS", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_DRAFTS_CORR {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_DRAFTS_CORR", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_DRAFTS_RFI {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_DRAFTS_RFI", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_DRAFTS_TR {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_DRAFTS_TR", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_INCOMING {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_INCOMING", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_INCOMING_CORR {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_INCOMING_CORR", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_INCOMING_RFI {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_INCOMING_RFI", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_INCOMING_TR {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_INCOMING_TR", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_OUTGOING {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_OUTGOING", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_OUTGOING_CORR {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_OUTGOING_CORR", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_OUTGOING_RFI {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_OUTGOING_RFI", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SEARCH_OUTGOING_TR {
            get {
                return ResourceManager.GetString("TXT_FILTER_SEARCH_OUTGOING_TR", resourceCulture);
            }
        }
        
        public static string TXT_FILTER_SHOW {
            get {
                return ResourceManager.GetString("TXT_FILTER_SHOW", resourceCulture);
            }
        }
        
        public static string TXT_FILTERDLG_ADVANCED {
            get {
                return ResourceManager.GetString("TXT_FILTERDLG_ADVANCED", resourceCulture);
            }
        }
        
        public static string TXT_FILTERDLG_SAVE_AS {
            get {
                return ResourceManager.GetString("TXT_FILTERDLG_SAVE_AS", resourceCulture);
            }
        }
        
        public static string TXT_FINALRESPDATE_STATIC {
            get {
                return ResourceManager.GetString("TXT_FINALRESPDATE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_FINISHING {
            get {
                return ResourceManager.GetString("TXT_FINISHING", resourceCulture);
            }
        }
        
        public static string TXT_FOLDER_DOCUMENT_COUNT {
            get {
                return ResourceManager.GetString("TXT_FOLDER_DOCUMENT_COUNT", resourceCulture);
            }
        }
        
        public static string TXT_FOLDER_NAME_ROOT {
            get {
                return ResourceManager.GetString("TXT_FOLDER_NAME_ROOT", resourceCulture);
            }
        }
        
        public static string TXT_FOLDER_NAME_SEARCHRESULTS {
            get {
                return ResourceManager.GetString("TXT_FOLDER_NAME_SEARCHRESULTS", resourceCulture);
            }
        }
    }
}
