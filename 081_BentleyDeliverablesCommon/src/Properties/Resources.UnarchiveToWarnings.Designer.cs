#pragma warning disable 1591

namespace Bentley.Deliverables.Common.Properties {

    public partial class Resources {

        /// <summary>
        ///   Looks up a localized string similar to Un-archiving document...
        /// </summary>
        public static string TXT_UNARCHIVE_SELECTED {
            get {
                return ResourceManager.GetString("TXT_UNARCHIVE_SELECTED", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to List of users who will receive this request.
        /// </summary>
        public static string TXT_USERLIST_MEMBERS_DESCRIPTION {
            get {
                return ResourceManager.GetString("TXT_USERLIST_MEMBERS_DESCRIPTION", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Selected members.
        /// </summary>
        public static string TXT_USERLIST_MEMBERS_DLG_TITLE {
            get {
                return ResourceManager.GetString("TXT_USERLIST_MEMBERS_DLG_TITLE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Company.
        /// </summary>
        public static string TXT_USERSLISTCTRL_COMPANY_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_COMPANY_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Consolidator.
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Consolidator option cannot be used for self-transmittals, standard transmittals and response only transmittals. 
        ///Set a valid response deadline to enable this option..
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_DISABLED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_DISABLED_TOOLTIP", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Request will be locked on {2} for users designated as Consolidator. 
        ///All other users in the response list may respond until deadline..
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_DUEDATE_INFO {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_DUEDATE_INFO", resourceCulture);
            }
        }
        
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_DUEDATE_RFI_LONG_INFO {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_DUEDATE_RFI_LONG_INFO", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Consolidator will be cutoff at {3} at 23:59 [-{0} GMT] and prevented from responding to the transmittal.
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_DUEDATE_SB_LONG_INFO {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_DUEDATE_SB_LONG_INFO", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Users designated as Consolidator will be cutoff on response deadline and can not reply once the response deadline is over..
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_HEADER_RFI_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_HEADER_RFI_TOOLTIP", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to User has permission to consolidate responses that will be submitted..
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_HEADER_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_HEADER_TOOLTIP", resourceCulture);
            }
        }
        
        /// <summary>
        ///    The consolidator setting allows the sender to give some users on the response list permission to see other users’ replies on the final response.
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_MESSAGE {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_MESSAGE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Consolidator option cannot be used for self-transmittals, standard transmittals and response only transmittals..
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_MESSAGE_TR {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_MESSAGE_TR", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Users will only see their own sent/reply items.
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_OFF_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_OFF_TOOLTIP", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Users will be able to see other users&apos; responses when they are sent to the initiator..
        /// </summary>
        public static string TXT_USERSLISTCTRL_CONSOLIDATOR_ON_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_CONSOLIDATOR_ON_TOOLTIP", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Email.
        /// </summary>
        public static string TXT_USERSLISTCTRL_EMAIL_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_EMAIL_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to User.
        /// </summary>
        public static string TXT_USERSLISTCTRL_NAME_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_NAME_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Position.
        /// </summary>
        public static string TXT_USERSLISTCTRL_POSITION_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_POSITION_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Project.
        /// </summary>
        public static string TXT_USERSLISTCTRL_PROJECT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_PROJECT_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Recipient.
        /// </summary>
        public static string TXT_USERSLISTCTRL_RECIPIENT_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_RECIPIENT_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Response.
        /// </summary>
        public static string TXT_USERSLISTCTRL_RESPONDTO_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_RESPONDTO_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Consolidator option cannot be used for standard transmittals and response only transmittals. 
        ///Set a valid response deadline to enable this option..
        /// </summary>
        public static string TXT_USERSLISTCTRL_RFI_CONSOLIDATOR_DISABLED_TOOLTIP {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_RFI_CONSOLIDATOR_DISABLED_TOOLTIP", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Status.
        /// </summary>
        public static string TXT_USERSLISTCTRL_STATUS_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_STATUS_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Title.
        /// </summary>
        public static string TXT_USERSLISTCTRL_TITLE_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_TITLE_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to User.
        /// </summary>
        public static string TXT_USERSLISTCTRL_USER_COLUMN {
            get {
                return ResourceManager.GetString("TXT_USERSLISTCTRL_USER_COLUMN", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Validation failed.
        /// </summary>
        public static string TXT_VALIDATION_FAILED {
            get {
                return ResourceManager.GetString("TXT_VALIDATION_FAILED", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to View final transmittal.
        /// </summary>
        public static string TXT_VIEW_FINAL_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_VIEW_FINAL_RESPONSE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to View partial transmittal.
        /// </summary>
        public static string TXT_VIEW_PARTIAL_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_VIEW_PARTIAL_RESPONSE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to View your final transmittal.
        /// </summary>
        public static string TXT_VIEW_YOUR_FINAL_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_VIEW_YOUR_FINAL_RESPONSE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Please wait while we retrieve your project data from the server..
        /// </summary>
        public static string TXT_WAIT_FOR_SERVER {
            get {
                return ResourceManager.GetString("TXT_WAIT_FOR_SERVER", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to You can not delete/update property as it is used on one or more workflow environments. You can remove it from the environment and try again to delete/update..
        /// </summary>
        public static string TXT_WARN_ENVIRONMENT_ATTRIBUTE_HAS_VALUES {
            get {
                return ResourceManager.GetString("TXT_WARN_ENVIRONMENT_ATTRIBUTE_HAS_VALUES", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Closing the response window may result in loss of data if task has been saved but not submitted to the reviewers.
        ///
        ///Do you wish to continue closing the response?.
        /// </summary>
        public static string TXT_WARN_LOGOUT {
            get {
                return ResourceManager.GetString("TXT_WARN_LOGOUT", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to An admin has unlocked your transmittal. Please ensure to return it back to the Reviewers at the earliest so that they can resume the review..
        /// </summary>
        public static string TXT_WARN_UNLOCK_RESPONSE {
            get {
                return ResourceManager.GetString("TXT_WARN_UNLOCK_RESPONSE", resourceCulture);
            }
        }
    }
}

#pragma warning restore 1591
