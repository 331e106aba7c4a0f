namespace Bentley.Deliverables.Common.Properties {
    public partial class Resources {
        
        public static string TXT_SETTING_PRIMARY_SUCCESS_PRIMARY_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_SUCCESS_PRIMARY_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SETTING_PRIMARY_SUCCESS_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_SUCCESS_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTING_PRIMARY_USERS_INFO_FIRST_SYNCHRONIZE {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_USERS_INFO_FIRST_SYNCHRONIZE", resourceCulture);
            }
        }
        
        public static string TXT_SETTING_PRIMARY_USERS_INFO_USERS_NO_ACCESS {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_USERS_INFO_USERS_NO_ACCESS", resourceCulture);
            }
        }
        
        public static string TXT_SETTING_PRIMARY_USERS_INFO_USERS_NO_ACCESS_QUESTION {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_USERS_INFO_USERS_NO_ACCESS_QUESTION", resourceCulture);
            }
        }
        
        public static string TXT_SETTING_PRIMARY_USERS_RADIO_PORTAL {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_USERS_RADIO_PORTAL", resourceCulture);
            }
        }
        
        public static string TXT_SETTING_PRIMARY_USERS_RADIO_REMOVE {
            get {
                return ResourceManager.GetString("TXT_SETTING_PRIMARY_USERS_RADIO_REMOVE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_ATTRIBUTES_CHANGES_TOOLTIP_ADD {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_ATTRIBUTES_CHANGES_TOOLTIP_ADD", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_ATTRIBUTES_CHANGES_TOOLTIP_REMOVE {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_ATTRIBUTES_CHANGES_TOOLTIP_REMOVE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_ATTRIBUTES_UNSET_VIEW_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_ATTRIBUTES_UNSET_VIEW_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_ATTRIBUTES_VIEW_CHANGES_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_ATTRIBUTES_VIEW_CHANGES_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_RESPONSE_TYPE_RESPONSE_TYPE_COMBO {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_RESPONSE_TYPE_RESPONSE_TYPE_COMBO", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_RESPONSE_TYPE_RESPONSE_TYPE_ICON_STATIC {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_RESPONSE_TYPE_RESPONSE_TYPE_ICON_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_RESPONSE_TYPE_RESPONSE_TYPE_LABEL {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_RESPONSE_TYPE_RESPONSE_TYPE_LABEL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_RESPONSE_TYPE_TITLE_MODIFY {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_RESPONSE_TYPE_TITLE_MODIFY", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGS_RESPONSE_TYPE_TITLE_NEW {
            get {
                return ResourceManager.GetString("TXT_SETTINGS_RESPONSE_TYPE_TITLE_NEW", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_ATTRIBUTES {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_ATTRIBUTES", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_ATTRIBUTES_SHOW_CHANGES {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_ATTRIBUTES_SHOW_CHANGES", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_DEFAULTVIEW {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_DEFAULTVIEW", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_MANAGEVIEWS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_MANAGEVIEWS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_MANAGEVIEWS_ENVIRONMENT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_MANAGEVIEWS_ENVIRONMENT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_NOTICE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_NOTICE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_SELECTEDVIEWS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_SELECTEDVIEWS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_ATTRIBUTESPAGE_TRANSMITTALS_VIEWS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_ATTRIBUTESPAGE_TRANSMITTALS_VIEWS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_CURRENT_USER {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_CURRENT_USER", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_CURRENT_USER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_CURRENT_USER_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_EXTERNAL_ORG {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_EXTERNAL_ORG", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_EXTERNAL_ORG_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_EXTERNAL_ORG_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_ACTIVE_USERS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_ACTIVE_USERS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_EXTERNAL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_EXTERNAL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_EXTERNAL_ORG_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_EXTERNAL_ORG_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_NO_EMAIL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_NO_EMAIL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_NO_USERS_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_NO_USERS_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_PENDING_USERS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_PENDING_USERS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_GROUP_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_GROUP_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_ACCESS {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_ACCESS", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_ACCESS_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_ACCESS_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_EMAIL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_EMAIL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_EMAIL_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_EMAIL_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_PW_USER {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_PW_USER", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_PW_USER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_PW_USER_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_SYNC {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_SYNC", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_NO_SYNC_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_NO_SYNC_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_COMMENTS_SYNCHRONIZED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_COMMENTS_SYNCHRONIZED_TOOLTIP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_COPY_PROPS_BUTTON {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_COPY_PROPS_BUTTON", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_JOHNSMITH {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_JOHNSMITH", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_NOTE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_NOTE2 {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_NOTE2", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_NOTE3 {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_NOTE3", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_OFF_COMMENT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_OFF_COMMENT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_OFF_RADIO {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_OFF_RADIO", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_ON_COMMENT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_ON_COMMENT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_ON_RADIO {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_ON_RADIO", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_PROJDOCCONTROLLER {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_PROJDOCCONTROLLER", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_PROJINFO1 {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_PROJINFO1", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_PROJINFO2 {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_PROJINFO2", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_PROJMNGR {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_PROJMNGR", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_PROJNAME {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_PROJNAME", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_SETTINGS_COPIED_NOTE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_SETTINGS_COPIED_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_GENERALPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_GENERALPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERS_INFO_ADMIN_REQUIRED {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERS_INFO_ADMIN_REQUIRED", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERS_INFO_NO_USERS_ADDED {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERS_INFO_NO_USERS_ADDED", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERS_INFO_USERS_ADDED {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERS_INFO_USERS_ADDED", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERS_INFO_USERS_DELETED {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERS_INFO_USERS_DELETED", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_ADMIN_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_ADMIN_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_APPROVE_RFI_RESPONSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_APPROVE_RFI_RESPONSE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_COMMENTS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_COMMENTS_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_EMAIL_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_EMAIL_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_ISSUETR_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_ISSUETR_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_NAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_NAME_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_RECEIVESB_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_RECEIVESB_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_ROLE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_ROLE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_INTERNALUSERSCTRL_VIEWTR_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_INTERNALUSERSCTRL_VIEWTR_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NOTIFICATIONPAGE_FOOTER {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NOTIFICATIONPAGE_FOOTER", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NOTIFICATIONPAGE_LETTERTEXT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NOTIFICATIONPAGE_LETTERTEXT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NOTIFICATIONPAGE_PURPOSE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NOTIFICATIONPAGE_PURPOSE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NOTIFICATIONPAGE_SUBJECT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NOTIFICATIONPAGE_SUBJECT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NOTIFICATIONSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NOTIFICATIONSPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_NOTE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBPREFIX {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBPREFIX", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBPREFIX_EXAMPLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBPREFIX_EXAMPLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBPREFIX_GROUPBOX {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBPREFIX_GROUPBOX", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBSTART_AT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_SUBSTART_AT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRPREFIX {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRPREFIX", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRPREFIX_EXAMPLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRPREFIX_EXAMPLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRPREFIX_GROUPBOX {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRPREFIX_GROUPBOX", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRSTART_AT {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_NUMBERINGRULESPAGE_TRSTART_AT", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_ADDINTERNALPARTICIPANTS_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_ADDINTERNALPARTICIPANTS_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_ADDPWUSER_BTN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_ADDPWUSER_BTN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_MANAGEROLES_BTN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_MANAGEROLES_BTN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_PWPARTLABEL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_PWPARTLABEL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_REMOVEPWUSER_BTN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_REMOVEPWUSER_BTN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_REQUEST_RFI_APPROVAL {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_REQUEST_RFI_APPROVAL", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONPAGE_REQUEST_RFI_APPROVAL_INFO {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONPAGE_REQUEST_RFI_APPROVAL_INFO", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PERMISSIONSPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PERMISSIONSPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_ACK_CHECK {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_ACK_CHECK", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_ACK_NOTE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_ACK_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_ACK_STATIC {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_ACK_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_NAME {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_NAME", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_RESPONSE_CHECK {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_RESPONSE_CHECK", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_RESPONSE_NOTE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_RESPONSE_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_RESPONSE_NOTE_UNCHECKED {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_RESPONSE_NOTE_UNCHECKED", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSE_RESPONSE_STATIC {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSE_RESPONSE_STATIC", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_ACKNOWLEDGE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_ACKNOWLEDGE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_NAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_NAME_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_NO {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_NO", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_RESPONSE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_RESPONSE_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_RESPONSE_NOT_EXPECTED {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_RESPONSE_NOT_EXPECTED", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_RESPONSE_TYPES_COLUMN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_RESPONSE_TYPES_COLUMN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESCTRL_YES {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESCTRL_YES", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_ADDNEWPURPOSE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_ADDNEWPURPOSE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_DELETEPURPOSE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_DELETEPURPOSE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_MODIFYPURPOSE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_MODIFYPURPOSE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_MOVEDOWN {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_MOVEDOWN", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_MOVEUP {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_MOVEUP", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_NOTE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_NOTE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_PURPOSESPAGE_TITLE {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_PURPOSESPAGE_TITLE", resourceCulture);
            }
        }
        
        public static string TXT_SETTINGSDLG_RESPONSE_ADDNEW {
            get {
                return ResourceManager.GetString("TXT_SETTINGSDLG_RESPONSE_ADDNEW", resourceCulture);
            }
        }
    }
}
