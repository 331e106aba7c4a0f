namespace Bentley.Deliverables.Common.Properties {
    public partial class Resources {
        
        public static string TXT_TR_OUT_PROP_REJECTED_NOTIFICATION {
            get {
                return ResourceManager.GetString("TXT_TR_OUT_PROP_REJECTED_NOTIFICATION", resourceCulture);
            }
        }
        
        public static string TXT_TR_PROP_RESPONSES_ATTACHMENTS_LABEL {
            get {
                return ResourceManager.GetString("TXT_TR_PROP_RESPONSES_ATTACHMENTS_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_TR_SHOW_FORWARDED_INFO1 {
            get {
                return ResourceManager.GetString("TXT_TR_SHOW_FORWARDED_INFO1", resourceCulture);
            }
        }
        
        public static string TXT_TR_SHOW_FORWARDED_INFO2 {
            get {
                return ResourceManager.GetString("TXT_TR_SHOW_FORWARDED_INFO2", resourceCulture);
            }
        }
        
        public static string TXT_TR_SHOW_FORWARDED_TITLE {
            get {
                return ResourceManager.GetString("TXT_TR_SHOW_FORWARDED_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC_REJECTED {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC_TO_REVIEW {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC_TO_REVIEW", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC_UNDER_REVIEW {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_DLG_ACKN_STATIC_UNDER_REVIEW", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_DLG_ISSUED_STATIC {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_DLG_ISSUED_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_DLG_STATE_STATIC {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_DLG_STATE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_RESPONSE_PAGE_NOTICE {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_RESPONSE_PAGE_NOTICE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMIT_DRAFT_RESPONSE_PAGE_NOTISSUED {
            get {
                return ResourceManager.GetString("TXT_TRANSMIT_DRAFT_RESPONSE_PAGE_NOTISSUED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_ACKNOWLEDGED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_ACKNOWLEDGED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_ACKNOWLEDGED_DATE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_ACKNOWLEDGED_DATE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_ACKNOWLEDGED_PPAGE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_ACKNOWLEDGED_PPAGE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_ALL_ACKNOWLEDGED_PPAGE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_ALL_ACKNOWLEDGED_PPAGE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_RECALLED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_RECALLED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_REJECTED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_YOU_ACKNOWLEDGED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_YOU_ACKNOWLEDGED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ACK_STATUS_YOU_ACKNOWLEDGED_PPAGE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ACK_STATUS_YOU_ACKNOWLEDGED_PPAGE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DISABLED_SELECT_MSG {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DISABLED_SELECT_MSG", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DISABLED_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DISABLED_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DRAFT_CAPTION {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DRAFT_CAPTION", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DRAFT_CAPTION_SAVED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DRAFT_CAPTION_SAVED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DRAFT_OPEN_READ_ONLY_MSG {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DRAFT_OPEN_READ_ONLY_MSG", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DRAFT_OPEN_SECONDARY_READ_ONLY_MSG {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DRAFT_OPEN_SECONDARY_READ_ONLY_MSG", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_DXM_INFO_TOOLTIP_TEXT {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_DXM_INFO_TOOLTIP_TEXT", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_ID_STATIC {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_ID_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROJECT_SELECT_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROJECT_SELECT_DLG_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROJECT_SELECT_INFO {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROJECT_SELECT_INFO", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROJECT_SELECT_INFO_NO_DOCS {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROJECT_SELECT_INFO_NO_DOCS", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_CAPTION {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_CAPTION", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_ACK_LABEL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_ACK_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_ACK_OVERDUE_DAY {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_ACK_OVERDUE_DAY", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_ACK_OVERDUE_DAYS {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_ACK_OVERDUE_DAYS", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_RECALLED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_RECALLED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_REJECTED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_REJECTED_BY {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_REJECTED_BY", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_REJECTED_BY_ALL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_REJECTED_BY_ALL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_RESPONDED_LABEL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_RESPONDED_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_RESPONSES_LABEL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_RESPONSES_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_STATE_STATIC {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_STATE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_SUBMITTAL_ACK_DEADLINE_LABEL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_SUBMITTAL_ACK_DEADLINE_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_PROP_DLG_SUBMITTAL_ACK_LABEL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_PROP_DLG_SUBMITTAL_ACK_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALL_CONFIRM {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALL_CONFIRM", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALL_INFO {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALL_INFO", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALL_INFO2 {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALL_INFO2", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALL_REASON {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALL_REASON", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALL_SUCCESS {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALL_SUCCESS", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALL_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALL_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RECALLED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RECALLED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESP_STATUS_ALL_RESPONDED_PPAGE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESP_STATUS_ALL_RESPONDED_PPAGE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESP_STATUS_ALL_RESPONDED_PPAGE_S {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESP_STATUS_ALL_RESPONDED_PPAGE_S", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESP_STATUS_RESPONDED_PPAGE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESP_STATUS_RESPONDED_PPAGE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESP_STATUS_RESPONDED_PPAGE_S {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESP_STATUS_RESPONDED_PPAGE_S", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESP_STATUS_YOU_RESPONDED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESP_STATUS_YOU_RESPONDED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESP_STATUS_YOU_RESPONDED_ADDITIONAL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESP_STATUS_YOU_RESPONDED_ADDITIONAL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESPONSE_STATUS_RECALLED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESPONSE_STATUS_RECALLED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_RESPONSE_STATUS_REJECTED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_RESPONSE_STATUS_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_SECONDARY_SELECT_MSG {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_SECONDARY_SELECT_MSG", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_ARCHIVED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_ARCHIVED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_CONFIDENTIAL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_CONFIDENTIAL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_DRAFT {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_DRAFT", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_ISSUED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_ISSUED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_RECALLED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_RECALLED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_RECEIVED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_RECEIVED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_REJECTED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_REJECTED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_REJECTED_ALL {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_REJECTED_ALL", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_STATUS_REJECTED_SOME {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_STATUS_REJECTED_SOME", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_VERSION_CURRENT {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_VERSION_CURRENT", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_VERSION_SUPERSEDED {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_VERSION_SUPERSEDED", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTAL_VERSION_SWITCH_TO_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTAL_VERSION_SWITCH_TO_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_PROP_AUDITTRAILPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_PROP_AUDITTRAILPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_PROP_DOCUMENTSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_PROP_DOCUMENTSPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_PROP_GENERALPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_PROP_GENERALPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_PROP_RECIPIENTSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_PROP_RECIPIENTSPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_PROP_RESPONSESPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_PROP_RESPONSESPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_PROP_SCHEDULINGPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_PROP_SCHEDULINGPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALS_REVIEW_MESSAGE_CHARSLEFT {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALS_REVIEW_MESSAGE_CHARSLEFT", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_AUDITTRAILPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_AUDITTRAILPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_DOCUMENTSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_DOCUMENTSPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_GENERALPAGE_CHARSLEFT {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_GENERALPAGE_CHARSLEFT", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_GENERALPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_GENERALPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_RECIPIENTSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_RECIPIENTSPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_RESPONSESPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_RESPONSESPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRANSMITTALSDRAFT_SCHEDULINGPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_TRANSMITTALSDRAFT_SCHEDULINGPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_ACKNOWLEDGEMENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_ACKNOWLEDGEMENT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_ACKNOWLEDGEMENT_HEADER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_ACKNOWLEDGEMENT_HEADER_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_COMMENTS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_COMMENTS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_COMPANY_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_COMPANY_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_NAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_NAME_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_PROJECT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_PROJECT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_RECIPIENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_RECIPIENT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_RESPONSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_RESPONSE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_RESPONSE_HEADER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_RESPONSE_HEADER_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_TRDRAFT_RECIPIENTSCTRL_TITLE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRDRAFT_RECIPIENTSCTRL_TITLE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_DRAFTS {
            get {
                return ResourceManager.GetString("TXT_TREENODE_DRAFTS", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_DRAFTS_SCOPE {
            get {
                return ResourceManager.GetString("TXT_TREENODE_DRAFTS_SCOPE", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_RFI {
            get {
                return ResourceManager.GetString("TXT_TREENODE_RFI", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_SB {
            get {
                return ResourceManager.GetString("TXT_TREENODE_SB", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_SEARCH_RESULTS {
            get {
                return ResourceManager.GetString("TXT_TREENODE_SEARCH_RESULTS", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_SEARCH_RESULTS_ALL {
            get {
                return ResourceManager.GetString("TXT_TREENODE_SEARCH_RESULTS_ALL", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_SUBMITTALS {
            get {
                return ResourceManager.GetString("TXT_TREENODE_SUBMITTALS", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_SUBMITTALS_SCOPE {
            get {
                return ResourceManager.GetString("TXT_TREENODE_SUBMITTALS_SCOPE", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ALL {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ALL", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ALL_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ALL_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ALL_NOT_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ALL_NOT_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ALL_OVERDUE {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ALL_OVERDUE", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ALL_WITH_ARCHIVED {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ALL_WITH_ARCHIVED", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ASSIGNED_TO_ME {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ASSIGNED_TO_ME", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_ASSIGNED_TO_ME_NOT_RESPONDED {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_ASSIGNED_TO_ME_NOT_RESPONDED", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_COMPLETED {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_COMPLETED", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_CREATED_BY_ME {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_CREATED_BY_ME", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TEXT_SHOWING_CREATED_OR_ISSUED_BY_ME {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TEXT_SHOWING_CREATED_OR_ISSUED_BY_ME", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TR {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TR", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TRANSMITTALS {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TRANSMITTALS", resourceCulture);
            }
        }
        
        public static string TXT_TREENODE_TRANSMITTALS_SCOPE {
            get {
                return ResourceManager.GetString("TXT_TREENODE_TRANSMITTALS_SCOPE", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_ACKNOWLEDGEMENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_ACKNOWLEDGEMENT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_ACKNOWLEDGEMENT_HEADER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_ACKNOWLEDGEMENT_HEADER_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_COMMENTS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_COMMENTS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_COMPANY_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_COMPANY_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_NAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_NAME_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_PROJECT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_PROJECT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_RECIPIENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_RECIPIENT_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_RESPONSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_RESPONSE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_RESPONSE_HEADER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_RESPONSE_HEADER_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_TITLE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_TITLE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_TRPROP_RECIPIENTSCTRL_VIEW_RESPONSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_TRPROP_RECIPIENTSCTRL_VIEW_RESPONSE_COLUMN", resourceCulture);
            }
        }
    }
}
