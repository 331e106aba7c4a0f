namespace Bentley.Deliverables.Common.Properties {
    
    public partial class Resources {
        
        public static string TXT_SETTINGSDLG_RESPONSE_DELETE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_DELETE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSE_MODIFY {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_MODIFY", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSE_MOVEDOWN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_MOVEDOWN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSE_MOVEUP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_MOVEUP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSE_TITLE_MODIFY {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_TITLE_MODIFY", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSE_TITLE_NEW {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_TITLE_NEW", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSESCTRL_NAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSESCTRL_NAME_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RFISTORAGEPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RFISTORAGEPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGE_GENERAL_PAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGE_GENERAL_PAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_CONFIDENTIAL_SB {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_CONFIDENTIAL_SB", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_CONFIDENTIAL_TR {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_CONFIDENTIAL_TR", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_CORRESPONDENCE_IN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_CORRESPONDENCE_IN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_CORRESPONDENCE_OUT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_CORRESPONDENCE_OUT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_INCRFI {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_INCRFI", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_LOCK_SUBMITTAL_DOCUMENTS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_LOCK_SUBMITTAL_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_LOCK_SUBMITTAL_DOCUMENTS_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_LOCK_SUBMITTAL_DOCUMENTS_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_OUTRFI {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_OUTRFI", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_PATH_COMPANY_LABEL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_PATH_COMPANY_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_PATH_LABEL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_PATH_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_PATH_LABEL_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_PATH_LABEL_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_PREVIEW {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_PREVIEW", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_INC_PKG_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_INC_PKG_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_LABEL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_PKG_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_PKG_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_SB_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_SB_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_TR_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_COMPANY_NAME_TR_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_INC_PKG_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_INC_PKG_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_INC_PKG_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_INC_PKG_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_PKG_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_PKG_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_SB_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_SB_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_TR_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_LABEL_TR_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_PKG_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_PKG_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_PKG_ID_COMPANY_NAME {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_PKG_ID_COMPANY_NAME", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_SB_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_SB_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_TR_ID {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_TR_ID", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_RADIO_TR_ID_COMPANY_NAME {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_RADIO_TR_ID_COMPANY_NAME", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_SB {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_SB", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_SB_INCOMINGFOLDER_SELECT_BTN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_SB_INCOMINGFOLDER_SELECT_BTN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_ATTR_DESC {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_ATTR_DESC", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_SELECT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_SELECT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_SELECT_BTN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_SELECT_BTN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_STATUS_COL_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_STRUCTURE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_STRUCTURE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_TR {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_TR", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_TR_INCOMINGFOLDER_SELECT_BTN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_TR_INCOMINGFOLDER_SELECT_BTN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_STORAGEPAGE_WARN_CHANGE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_STORAGEPAGE_WARN_CHANGE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ADDED_BY_ME_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_ADDED_BY_ME_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ADDED_BY_ME_RFI_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_ADDED_BY_ME_RFI_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_CONTENT_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_CONTENT_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_CONTENT_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_CONTENT_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_DOCUMENTS {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_REVIEWERS_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_REVIEWERS_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_ALL_REVIEWERS_RFI_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_ALL_REVIEWERS_RFI_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_APPROVED_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_APPROVED_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_APPROVED_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_APPROVED_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_FAILING_DOCUMENTS {
            get {
                return ResourceManager.GetString("TXT_SHOW_FAILING_DOCUMENTS", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_FORWARDED_RFIS {
            get {
                return ResourceManager.GetString("TXT_SHOW_FORWARDED_RFIS", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_MODIFIED_AFTER_ISSUE_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_MODIFIED_AFTER_ISSUE_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_MODIFIED_AFTER_ISSUE_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_MODIFIED_AFTER_ISSUE_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_NOT_RESP_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_NOT_RESP_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_NOT_RESP_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_NOT_RESP_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_REJECTED_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_REJECTED_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_REJECTED_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_REJECTED_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_RESP_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_RESP_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_RESP_BUTTON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SHOW_RESP_BUTTON_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SHOW_SENT_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SHOW_SENT_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_START_RESPONDING {
            get {
                return ResourceManager.GetString("TXT_START_RESPONDING", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_ADDITIONAL_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_STATUS_ADDITIONAL_RESPONSE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_ADDITIONAL_REVIEW {
            get {
                return ResourceManager.GetString("TXT_STATUS_ADDITIONAL_REVIEW", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_ACK_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_ACK_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_ISSUE_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_ISSUE_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_RESPONSE_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_RESPONSE_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_TO_ACK {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_TO_ACK", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_TO_ISSUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_TO_ISSUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_TO_RESPOND {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_TO_RESPOND", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_TO_REVIEW {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_TO_REVIEW", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAY_TO_REVIEW_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAY_TO_REVIEW_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_ACK_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_ACK_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_ISSUE_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_ISSUE_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_RESPONSE_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_RESPONSE_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_TO_ACK {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_TO_ACK", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_TO_ISSUE {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_TO_ISSUE", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_TO_RESPOND {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_TO_RESPOND", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_DAYS_TO_REVIEW {
            get {
                return ResourceManager.GetString("TXT_STATUS_DAYS_TO_REVIEW", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_INVITES_REJECTED {
            get {
                return ResourceManager.GetString("TXT_STATUS_INVITES_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_PRELIMINARY_ACCEPTED {
            get {
                return ResourceManager.GetString("TXT_STATUS_PRELIMINARY_ACCEPTED", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_PRELIMINARY_REJECTED {
            get {
                return ResourceManager.GetString("TXT_STATUS_PRELIMINARY_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_STATUS_RESPONSE_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_STATUS_RESPONSE_NOT_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SUBJECT_STATIC {
            get {
                return ResourceManager.GetString("TXT_SUBJECT_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTAL_ACK_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_SUBMITTAL_ACK_NOT_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTAL_PERSONAL_ACK_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_SUBMITTAL_PERSONAL_ACK_NOT_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTAL_PERSONAL_RESP_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_SUBMITTAL_PERSONAL_RESP_NOT_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTAL_PERSONAL_RFI_APPROVAL_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_SUBMITTAL_PERSONAL_RFI_APPROVAL_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTAL_PROP_CAPTION {
            get {
                return ResourceManager.GetString("TXT_SUBMITTAL_PROP_CAPTION", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTAL_RESP_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_SUBMITTAL_RESP_NOT_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_MY_RESPONSE_SUMMARIZE_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_MY_RESPONSE_SUMMARIZE_RESPONSES", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_MY_RESPONSE_SUMMARIZE_RESPONSES_INFO {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_MY_RESPONSE_SUMMARIZE_RESPONSES_INFO", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_PROP_MYRESPONSEPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_PROP_MYRESPONSEPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_TAB_ADDITIONAL_REVIEWERS {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_TAB_ADDITIONAL_REVIEWERS", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_TAB_MULTIPLE_USER_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_TAB_MULTIPLE_USER_RESPONSES", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_TAB_MY_RESPONSE_ATTRIBUTES {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_TAB_MY_RESPONSE_ATTRIBUTES", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_TAB_MY_RESPONSE_DETAILS {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_TAB_MY_RESPONSE_DETAILS", resourceCulture);
            }
        }
        
        public static string TXT_SUBMITTALS_TAB_USER_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_SUBMITTALS_TAB_USER_RESPONSES", resourceCulture);
            }
        }
        
        public static string TXT_SUMBITTALS_MY_RESPONSE_SUMMARIZE_RESPONSES_NOT_ALL_RESPONDED {
            get {
                return ResourceManager.GetString("TXT_SUMBITTALS_MY_RESPONSE_SUMMARIZE_RESPONSES_NOT_ALL_RESPONDED", resourceCulture);
            }
        }
        
        public static string TXT_SUMBITTALS_MY_RESPONSE_SUMMARIZE_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SUMBITTALS_MY_RESPONSE_SUMMARIZE_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_TITLE_DRAFT_EXISTS {
            get {
                return ResourceManager.GetString("TXT_TITLE_DRAFT_EXISTS", resourceCulture);
            }
        }
        
        public static string TXT_TITLE_WARNING {
            get {
                return ResourceManager.GetString("TXT_TITLE_WARNING", resourceCulture);
            }
        }
        
        public static string TXT_TO_BTN {
            get {
                return ResourceManager.GetString("TXT_TO_BTN", resourceCulture);
            }
        }
        
        public static string TXT_TO_STATIC {
            get {
                return ResourceManager.GetString("TXT_TO_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOO_LONG {
            get {
                return ResourceManager.GetString("TXT_TOO_LONG", resourceCulture);
            }
        }
        
        public static string TXT_TOO_SHORT {
            get {
                return ResourceManager.GetString("TXT_TOO_SHORT", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_ISSUED_COMMENT_STATIC {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_ISSUED_COMMENT_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_ISSUED_RESPOND_STATIC {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_ISSUED_RESPOND_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_ISSUED_SEARCHRESULTS_COMMENT_STATIC {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_ISSUED_SEARCHRESULTS_COMMENT_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_ISSUED_SEARCHRESULTS_RESPOND_STATIC {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_ISSUED_SEARCHRESULTS_RESPOND_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_SEARCHRESULTS_STATIC {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_SEARCHRESULTS_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_SEARCHRESULTS_STATIC_NO_SEE_ALL_LINK {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_SEARCHRESULTS_STATIC_NO_SEE_ALL_LINK", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_STATIC {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TOTAL_ITEMS_STATIC_NO_SEE_ALL_LINK {
            get {
                return ResourceManager.GetString("TXT_TOTAL_ITEMS_STATIC_NO_SEE_ALL_LINK", resourceCulture);
            }
        }
        
        public static string TXT_TR_ATTACHMENT_STATUS_CONFIDENTIAL {
            get {
                return ResourceManager.GetString("TXT_TR_ATTACHMENT_STATUS_CONFIDENTIAL", resourceCulture);
            }
        }
        
        public static string TXT_TR_ATTACHMENT_STATUS_FULLY_IMPORTED {
            get {
                return ResourceManager.GetString("TXT_TR_ATTACHMENT_STATUS_FULLY_IMPORTED", resourceCulture);
            }
        }
        
        public static string TXT_TR_ATTACHMENT_STATUS_NO_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_TR_ATTACHMENT_STATUS_NO_ATTACHMENTS", resourceCulture);
            }
        }
        
        public static string TXT_TR_ATTACHMENT_STATUS_NONE_IMPORTED {
            get {
                return ResourceManager.GetString("TXT_TR_ATTACHMENT_STATUS_NONE_IMPORTED", resourceCulture);
            }
        }
        
        public static string TXT_TR_ATTACHMENT_STATUS_SOME_IMPORTED {
            get {
                return ResourceManager.GetString("TXT_TR_ATTACHMENT_STATUS_SOME_IMPORTED", resourceCulture);
            }
        }
        
        public static string TXT_TR_IN_PROP_REJECTED_NOTIFICATION {
            get {
                return ResourceManager.GetString("TXT_TR_IN_PROP_REJECTED_NOTIFICATION", resourceCulture);
            }
        }
    }
}
