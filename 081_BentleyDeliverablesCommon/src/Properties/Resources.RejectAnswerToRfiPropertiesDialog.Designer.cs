namespace Bentley.Deliverables.Common.Properties {
    public partial class Resources {
        
        public static string TXT_REJECT_ANSW_RFI_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_ANSW_RFI_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECT_MSG_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_MSG_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_MSG_TEXT {
            get {
                return ResourceManager.GetString("TXT_REJECT_MSG_TEXT", resourceCulture);
            }
        }
        public static string TXT_REJECT_MSG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_MSG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_DUE_DATE_RESET_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_DUE_DATE_RESET_MESSAGE", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_INFO {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_INFO", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_MESSAGE", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_MSG_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_MSG_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_MSG_TEXT {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_MSG_TEXT", resourceCulture);
            }
        }
        public static string TXT_REJECT_PACKAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_PACKAGE_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECT_REVIEWED_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_REVIEWED_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_REVIEWED_INFO {
            get {
                return ResourceManager.GetString("TXT_REJECT_REVIEWED_INFO", resourceCulture);
            }
        }
        public static string TXT_REJECT_REVIEWED_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_REJECT_REVIEWED_MESSAGE", resourceCulture);
            }
        }
        public static string TXT_REJECT_REVIEWED_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_REVIEWED_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECT_RFI_DRAFT_MSG_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_RFI_DRAFT_MSG_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_RFI_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_RFI_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_RFI_MSG_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_RFI_MSG_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_RFI_REVIEWED_HEADER {
            get {
                return ResourceManager.GetString("TXT_REJECT_RFI_REVIEWED_HEADER", resourceCulture);
            }
        }
        public static string TXT_REJECT_RFI_REVIEWED_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_RFI_REVIEWED_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECT_RFI_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_RFI_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECT_TR_MSG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REJECT_TR_MSG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REJECTANSWER_BUTTON {
            get {
                return ResourceManager.GetString("TXT_REJECTANSWER_BUTTON", resourceCulture);
            }
        }
        public static string TXT_REJECTING_ANSWER_RFI {
            get {
                return ResourceManager.GetString("TXT_REJECTING_ANSWER_RFI", resourceCulture);
            }
        }
        public static string TXT_REJECTING_ANSWER_RFI_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_REJECTING_ANSWER_RFI_TOOLTIP", resourceCulture);
            }
        }
        public static string TXT_REJECTING_PACKAGE {
            get {
                return ResourceManager.GetString("TXT_REJECTING_PACKAGE", resourceCulture);
            }
        }
        public static string TXT_REJECTING_RFI {
            get {
                return ResourceManager.GetString("TXT_REJECTING_RFI", resourceCulture);
            }
        }
        public static string TXT_REMOVE_ADDITIONAL_RESPONDER_BTN {
            get {
                return ResourceManager.GetString("TXT_REMOVE_ADDITIONAL_RESPONDER_BTN", resourceCulture);
            }
        }
        public static string TXT_REMOVE_ADDITIONAL_REVIEWER_BTN {
            get {
                return ResourceManager.GetString("TXT_REMOVE_ADDITIONAL_REVIEWER_BTN", resourceCulture);
            }
        }
        public static string TXT_REMOVE_BUTTON {
            get {
                return ResourceManager.GetString("TXT_REMOVE_BUTTON", resourceCulture);
            }
        }
        public static string TXT_REMOVE_RESPONDER_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_RESPONDER_DIALOG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_RESPONDER_TEXT {
            get {
                return ResourceManager.GetString("TXT_REMOVE_RESPONDER_TEXT", resourceCulture);
            }
        }
        public static string TXT_REMOVE_RESPONDER_TEXT_INDIRECT {
            get {
                return ResourceManager.GetString("TXT_REMOVE_RESPONDER_TEXT_INDIRECT", resourceCulture);
            }
        }
        public static string TXT_REMOVE_RESPONDER_TEXT_INDIRECT_MULTI {
            get {
                return ResourceManager.GetString("TXT_REMOVE_RESPONDER_TEXT_INDIRECT_MULTI", resourceCulture);
            }
        }
        public static string TXT_REMOVE_RESPONDER_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_RESPONDER_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_REVIEWER_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_REVIEWER_DIALOG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_REVIEWER_TEXT {
            get {
                return ResourceManager.GetString("TXT_REMOVE_REVIEWER_TEXT", resourceCulture);
            }
        }
        public static string TXT_REMOVE_REVIEWER_TEXT_INDIRECT {
            get {
                return ResourceManager.GetString("TXT_REMOVE_REVIEWER_TEXT_INDIRECT", resourceCulture);
            }
        }
        public static string TXT_REMOVE_REVIEWER_TEXT_INDIRECT_MULTI {
            get {
                return ResourceManager.GetString("TXT_REMOVE_REVIEWER_TEXT_INDIRECT_MULTI", resourceCulture);
            }
        }
        public static string TXT_REMOVE_REVIEWER_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_REVIEWER_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_ADMIN_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_ADMIN_MESSAGE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_ADMIN_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_ADMIN_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_APPROVE_RFI_RESPONSE_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_APPROVE_RFI_RESPONSE_MESSAGE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_APPROVE_RFI_RESPONSE_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_APPROVE_RFI_RESPONSE_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_ISSUE_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_ISSUE_MESSAGE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_ISSUE_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_ISSUE_TITLE", resourceCulture);
            }
        }
        public static string TXT_REMOVE_SELF_PERMISSIONS_RECEIVE_TITLE {
            get {
                return ResourceManager.GetString("TXT_REMOVE_SELF_PERMISSIONS_RECEIVE_TITLE", resourceCulture);
            }
        }
        public static string TXT_REQUEST_ADDITIONAL_REVIEW_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REQUEST_ADDITIONAL_REVIEW_DLG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REQUEST_ADVISORY_RESPONSE_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REQUEST_ADVISORY_RESPONSE_DLG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REQUEST_RESPONSE_APPROVAL_PENDING_ADDITIONAL_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_REQUEST_RESPONSE_APPROVAL_PENDING_ADDITIONAL_SUBTITLE", resourceCulture);
            }
        }
        public static string TXT_REQUEST_RESPONSE_APPROVAL_PENDING_ADDITIONAL_TEXT {
            get {
                return ResourceManager.GetString("TXT_REQUEST_RESPONSE_APPROVAL_PENDING_ADDITIONAL_TEXT", resourceCulture);
            }
        }
        public static string TXT_REQUEST_RESPONSE_APPROVAL_PENDING_ADDITIONAL_TITLE {
            get {
                return ResourceManager.GetString("TXT_REQUEST_RESPONSE_APPROVAL_PENDING_ADDITIONAL_TITLE", resourceCulture);
            }
        }
        public static string TXT_REQUEST_RFI_RESPONSE_APPROVAL_BUTTON {
            get {
                return ResourceManager.GetString("TXT_REQUEST_RFI_RESPONSE_APPROVAL_BUTTON", resourceCulture);
            }
        }
        public static string TXT_RESP_MENU_SHOW_RESPONSES {
            get {
                return ResourceManager.GetString("TXT_RESP_MENU_SHOW_RESPONSES", resourceCulture);
            }
        }
        public static string TXT_RESPONDBY_STATIC {
            get {
                return ResourceManager.GetString("TXT_RESPONDBY_STATIC", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ADDED_DIALOG_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ADDED_DIALOG_SUBTITLE", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ADDED_DIALOG_SUBTITLE_MULTIPLE {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ADDED_DIALOG_SUBTITLE_MULTIPLE", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ADDED_DIALOG_TEXT {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ADDED_DIALOG_TEXT", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ADDED_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ADDED_DIALOG_TITLE", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ALREADY_ADDED_DIALOG_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ALREADY_ADDED_DIALOG_SUBTITLE", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ALREADY_ADDED_DIALOG_TEXT {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ALREADY_ADDED_DIALOG_TEXT", resourceCulture);
            }
        }
        public static string TXT_RESPONDER_ALREADY_ADDED_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_RESPONDER_ALREADY_ADDED_DIALOG_TITLE", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_ACTIONS_BTN {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_ACTIONS_BTN", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_ADVISORY_DUE_DATE {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_ADVISORY_DUE_DATE", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_APPROVED_WITH_COMMENTS {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_APPROVED_WITH_COMMENTS", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_ATTACHMENT_NOT_FOUND_PLEASE_IMPORT {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_ATTACHMENT_NOT_FOUND_PLEASE_IMPORT", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_COMMENT {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_COMMENT", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_NAME_ALREADY_TAKEN {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_NAME_ALREADY_TAKEN", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_NO_DEADLINE {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_NO_DEADLINE", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_NOT_REQUIRED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_NOT_SENT_YET {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_NOT_SENT_YET", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_PENDING_RESPONDERS_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_PENDING_RESPONDERS_SUBTITLE", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_PENDING_RESPONDERS_TEXT {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_PENDING_RESPONDERS_TEXT", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_PENDING_RESPONDERS_TITLE {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_PENDING_RESPONDERS_TITLE", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_PENDING_RFI_RESPONDERS_TEXT {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_PENDING_RFI_RESPONDERS_TEXT", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_REJECTED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_REJECTED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RESPONDED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RESPONDED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RESPONDED_ITEM_COUNT {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RESPONDED_ITEM_COUNT", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RESPONDED_USER_FULL {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RESPONDED_USER_FULL", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RESPONSE_COMMENTED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RESPONSE_COMMENTED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RESPONSE_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RESPONSE_NOT_REQUIRED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RESPONSE_PENDING {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RESPONSE_PENDING", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_REVISE_RESUBMIT {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_REVISE_RESUBMIT", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_RFI_RECALLED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_RFI_RECALLED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_SENT_LOCKED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_SENT_LOCKED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_SENT_LOCKED_ON {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_SENT_LOCKED_ON", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_SENT_LOCKED_ON_UNLOCK {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_SENT_LOCKED_ON_UNLOCK", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_SHOW_FORWARDED_BTN {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_SHOW_FORWARDED_BTN", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_STATUS_APPROVED {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_STATUS_APPROVED", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_STATUS_OPTIONAL {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_STATUS_OPTIONAL", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_UNLOCK {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_UNLOCK", resourceCulture);
            }
        }
        public static string TXT_RESPONSE_WILL_NOT_RESPOND {
            get {
                return ResourceManager.GetString("TXT_RESPONSE_WILL_NOT_RESPOND", resourceCulture);
            }
        }
        public static string TXT_RESPONSESCTRL_ADDITIONAL_REVIEWERS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_RESPONSESCTRL_ADDITIONAL_REVIEWERS_COLUMN", resourceCulture);
            }
        }
        public static string TXT_RESPONSESCTRL_COMMENT_INCLUDED {
            get {
                return ResourceManager.GetString("TXT_RESPONSESCTRL_COMMENT_INCLUDED", resourceCulture);
            }
        }
        public static string TXT_RESPONSESCTRL_MY_RESPONSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_RESPONSESCTRL_MY_RESPONSE_COLUMN", resourceCulture);
            }
        }
        public static string TXT_REVIEW_COMMENTS_STATIC {
            get {
                return ResourceManager.GetString("TXT_REVIEW_COMMENTS_STATIC", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_ADDED_DIALOG_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_ADDED_DIALOG_SUBTITLE", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_ADDED_DIALOG_TEXT {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_ADDED_DIALOG_TEXT", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_ADDED_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_ADDED_DIALOG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_ALREADY_ADDED_DIALOG_SUBTITLE {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_ALREADY_ADDED_DIALOG_SUBTITLE", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_ALREADY_ADDED_DIALOG_TEXT {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_ALREADY_ADDED_DIALOG_TEXT", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_ALREADY_ADDED_DIALOG_TITLE {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_ALREADY_ADDED_DIALOG_TITLE", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_MENU_NO_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_MENU_NO_ATTACHMENTS", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_MENU_OPEN_ATTACHMENT {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_MENU_OPEN_ATTACHMENT", resourceCulture);
            }
        }
        public static string TXT_REVIEWER_UNKNOWN {
            get {
                return ResourceManager.GetString("TXT_REVIEWER_UNKNOWN", resourceCulture);
            }
        }
        public static string TXT_RFI_ACK_STATUS_ACKNOWLEDGED_DATE {
            get {
                return ResourceManager.GetString("TXT_RFI_ACK_STATUS_ACKNOWLEDGED_DATE", resourceCulture);
            }
        }
        public static string TXT_RFI_ADVISOR_STATUS_ANSWERED {
            get {
                return ResourceManager.GetString("TXT_RFI_ADVISOR_STATUS_ANSWERED", resourceCulture);
            }
        }
        public static string TXT_RFI_ADVISOR_STATUS_NOT_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_RFI_ADVISOR_STATUS_NOT_REQUIRED", resourceCulture);
            }
        }
        public static string TXT_RFI_ADVISOR_STATUS_PENDING {
            get {
                return ResourceManager.GetString("TXT_RFI_ADVISOR_STATUS_PENDING", resourceCulture);
            }
        }
        public static string TXT_RFI_AREYOUSURE_ISSUE {
            get {
                return ResourceManager.GetString("TXT_RFI_AREYOUSURE_ISSUE", resourceCulture);
            }
        }
        public static string TXT_RFI_ATTACHMENT_STATIC {
            get {
                return ResourceManager.GetString("TXT_RFI_ATTACHMENT_STATIC", resourceCulture);
            }
        }
        public static string TXT_RFI_BROWSE_ATTACHMENTS {
            get {
                return ResourceManager.GetString("TXT_RFI_BROWSE_ATTACHMENTS", resourceCulture);
            }
        }
        public static string TXT_RFI_BROWSE_ATTACHMENTS_BTN {
            get {
                return ResourceManager.GetString("TXT_RFI_BROWSE_ATTACHMENTS_BTN", resourceCulture);
            }
        }
        public static string TXT_RFI_BROWSE_RELATED {
            get {
                return ResourceManager.GetString("TXT_RFI_BROWSE_RELATED", resourceCulture);
            }
        }
        public static string TXT_RFI_CONFIRM_ISSUE_INFO {
            get {
                return ResourceManager.GetString("TXT_RFI_CONFIRM_ISSUE_INFO", resourceCulture);
            }
        }
        public static string TXT_RFI_CONFIRM_ISSUE_INFO2 {
            get {
                return ResourceManager.GetString("TXT_RFI_CONFIRM_ISSUE_INFO2", resourceCulture);
            }
        }
        public static string TXT_RFI_CONFIRM_ISSUE_RECIPIENT {
            get {
                return ResourceManager.GetString("TXT_RFI_CONFIRM_ISSUE_RECIPIENT", resourceCulture);
            }
        }
        public static string TXT_RFI_CONFIRM_ISSUE_TITLE {
            get {
                return ResourceManager.GetString("TXT_RFI_CONFIRM_ISSUE_TITLE", resourceCulture);
            }
        }
        public static string TXT_RFI_COPIED_RESPONSE_DETAILS {
            get {
                return ResourceManager.GetString("TXT_RFI_COPIED_RESPONSE_DETAILS", resourceCulture);
            }
        }
        public static string TXT_RFI_COPIED_RESPONSE_TEMPLATE {
            get {
                return ResourceManager.GetString("TXT_RFI_COPIED_RESPONSE_TEMPLATE", resourceCulture);
            }
        }
        public static string TXT_RFI_DELETE_REJECTED_CHECKBOX {
            get {
                return ResourceManager.GetString("TXT_RFI_DELETE_REJECTED_CHECKBOX", resourceCulture);
            }
        }
        public static string TXT_RFI_DRAFT_CAPTION {
            get {
                return ResourceManager.GetString("TXT_RFI_DRAFT_CAPTION", resourceCulture);
            }
        }
        public static string TXT_RFI_DRAFT_CAPTION_SAVED {
            get {
                return ResourceManager.GetString("TXT_RFI_DRAFT_CAPTION_SAVED", resourceCulture);
            }
        }
        public static string TXT_RFI_DRAFT_RESPONSE_PAGE_NOTICE {
            get {
                return ResourceManager.GetString("TXT_RFI_DRAFT_RESPONSE_PAGE_NOTICE", resourceCulture);
            }
        }
        public static string TXT_RFI_DRAFT_RESPONSE_PAGE_NOTISSUED {
            get {
                return ResourceManager.GetString("TXT_RFI_DRAFT_RESPONSE_PAGE_NOTISSUED", resourceCulture);
            }
        }
        public static string TXT_RFI_DRAFT_RESPONSE_PAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_RFI_DRAFT_RESPONSE_PAGE_TITLE", resourceCulture);
            }
        }
        public static string TXT_RFI_EB_PROP_SHOW_ALL {
            get {
                return ResourceManager.GetString("TXT_RFI_EB_PROP_SHOW_ALL", resourceCulture);
            }
        }
        public static string TXT_RFI_EB_PROP_SHOW_BASKET {
            get {
                return ResourceManager.GetString("TXT_RFI_EB_PROP_SHOW_BASKET", resourceCulture);
            }
        }
        public static string TXT_RFI_FINAL_ASSESSMENT_DIFFERS_INFO {
            get {
                return ResourceManager.GetString("TXT_RFI_FINAL_ASSESSMENT_DIFFERS_INFO", resourceCulture);
            }
        }
        public static string TXT_RFI_FINAL_ASSESSMENT_REMINDER {
            get {
                return ResourceManager.GetString("TXT_RFI_FINAL_ASSESSMENT_REMINDER", resourceCulture);
            }
        }
        public static string TXT_RFI_FORWARDING_AUTO_CONSOLIDATION_DETAILS {
            get {
                return ResourceManager.GetString("TXT_RFI_FORWARDING_AUTO_CONSOLIDATION_DETAILS", resourceCulture);
            }
        }
        public static string TXT_RFI_INVITE_DELETED {
            get {
                return ResourceManager.GetString("TXT_RFI_INVITE_DELETED", resourceCulture);
            }
        }
        public static string TXT_RFI_INVITE_REJECTED {
            get {
                return ResourceManager.GetString("TXT_RFI_INVITE_REJECTED", resourceCulture);
            }
        }
        public static string TXT_RFI_PR_RESPONSE_CYCLE {
            get {
                return ResourceManager.GetString("TXT_RFI_PR_RESPONSE_CYCLE", resourceCulture);
            }
        }
        public static string TXT_RFI_PRELIMINARY_RESPONSE_ACCEPTED {
            get {
                return ResourceManager.GetString("TXT_RFI_PRELIMINARY_RESPONSE_ACCEPTED", resourceCulture);
            }
        }
        public static string TXT_RFI_PRELIMINARY_RESPONSE_AWAITING_REVIEW_IN {
            get {
                return ResourceManager.GetString("TXT_RFI_PRELIMINARY_RESPONSE_AWAITING_REVIEW_IN", resourceCulture);
            }
        }
        public static string TXT_RFI_PRELIMINARY_RESPONSE_AWAITING_REVIEW_OUT {
            get {
                return ResourceManager.GetString("TXT_RFI_PRELIMINARY_RESPONSE_AWAITING_REVIEW_OUT", resourceCulture);
            }
        }
        public static string TXT_RFI_PRELIMINARY_RESPONSE_REJECTED {
            get {
                return ResourceManager.GetString("TXT_RFI_PRELIMINARY_RESPONSE_REJECTED", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_ADDITIONAL_RESPONDERS_TITLE {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_ADDITIONAL_RESPONDERS_TITLE", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_ANSWERDETAILSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_ANSWERDETAILSPAGE_TITLE", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_ANSWERPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_ANSWERPAGE_TITLE", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_CAPTION {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_CAPTION", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_DLG_RECALLED {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_DLG_RECALLED", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_DLG_REJECTED {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_DLG_REJECTED", resourceCulture);
            }
        }
        public static string TXT_RFI_PROP_DLG_RESP_ACCEPTED_LABEL {
            get {
                return ResourceManager.GetString("TXT_RFI_PROP_DLG_RESP_ACCEPTED_LABEL", resourceCulture);
            }
        }
    }
}
