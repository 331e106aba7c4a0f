namespace ConnectProjectsIntegration.Ui.Resources {
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    public class UiStrings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UiStrings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ConnectProjectsIntegration.Ui.Resources.UiStrings", typeof(UiStrings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string CPI_UI_BUTTON_CANCEL {
            get {
                return ResourceManager.GetString("CPI_UI_BUTTON_CANCEL", resourceCulture);
            }
        }
        
        public static string CPI_UI_BUTTON_CONTINUE {
            get {
                return ResourceManager.GetString("CPI_UI_BUTTON_CONTINUE", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_BAV_TEXTBLOCK {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_BAV_TEXTBLOCK", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_EV_TEXTBLOCK {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_EV_TEXTBLOCK", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_EVM_DEFAULTERROR {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_EVM_DEFAULTERROR", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_EVM_DETAILSCAPTION {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_EVM_DETAILSCAPTION", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_NLV_TEXTBLOCK {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_NLV_TEXTBLOCK", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_NLVM_ERR_SIGNIN {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_NLVM_ERR_SIGNIN", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_NLVM_ERR_SIGNIN_CHECKCLIENT {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_NLVM_ERR_SIGNIN_CHECKCLIENT", resourceCulture);
            }
        }
        
        public static string CPI_UI_COMMON_NLVM_ERR_SIGNIN_INITCLIENT {
            get {
                return ResourceManager.GetString("CPI_UI_COMMON_NLVM_ERR_SIGNIN_INITCLIENT", resourceCulture);
            }
        }
        
        public static string CPI_UI_LICENSEWARNING_LINKTEXT {
            get {
                return ResourceManager.GetString("CPI_UI_LICENSEWARNING_LINKTEXT", resourceCulture);
            }
        }
        
        public static string CPI_UI_LICENSEWARNING_LINKURL {
            get {
                return ResourceManager.GetString("CPI_UI_LICENSEWARNING_LINKURL", resourceCulture);
            }
        }
        
        public static string CPI_UI_LICENSEWARNING_MESSAGE {
            get {
                return ResourceManager.GetString("CPI_UI_LICENSEWARNING_MESSAGE", resourceCulture);
            }
        }
        
        public static string CPI_UI_LICENSEWARNING_TITLE {
            get {
                return ResourceManager.GetString("CPI_UI_LICENSEWARNING_TITLE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PREVIEWPANE_PB_NAVIGATING {
            get {
                return ResourceManager.GetString("CPI_UI_PREVIEWPANE_PB_NAVIGATING", resourceCulture);
            }
        }
        
        public static string CPI_UI_PREVIEWPANE_PHVM_ERR_PORTAL {
            get {
                return ResourceManager.GetString("CPI_UI_PREVIEWPANE_PHVM_ERR_PORTAL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALAUTHENTICATIONURL {
            get {
                return ResourceManager.GetString("CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALAUTHENTICATIONURL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALURL {
            get {
                return ResourceManager.GetString("CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALURL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PREVIEWPANE_PHVM_ERR_PROJECTPORTAL {
            get {
                return ResourceManager.GetString("CPI_UI_PREVIEWPANE_PHVM_ERR_PROJECTPORTAL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PREVIEWPANE_PHVM_ERR_USERPORTAL {
            get {
                return ResourceManager.GetString("CPI_UI_PREVIEWPANE_PHVM_ERR_USERPORTAL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROJECTCHOOSER_ERR_NOTINSTALLED {
            get {
                return ResourceManager.GetString("CPI_UI_PROJECTCHOOSER_ERR_NOTINSTALLED", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROJECTCHOOSER_ERR_NOTRESPONSIVE {
            get {
                return ResourceManager.GetString("CPI_UI_PROJECTCHOOSER_ERR_NOTRESPONSIVE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROJECTCHOOSER_ERR_SIGNIN_REQUIRED {
            get {
                return ResourceManager.GetString("CPI_UI_PROJECTCHOOSER_ERR_SIGNIN_REQUIRED", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROJECTCHOOSER_MSG_TITLE {
            get {
                return ResourceManager.GetString("CPI_UI_PROJECTCHOOSER_MSG_TITLE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROJECTCHOOSER_TITLE {
            get {
                return ResourceManager.GetString("CPI_UI_PROJECTCHOOSER_TITLE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADV_BUTTON_CHANGEASSOC {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADV_BUTTON_CHANGEASSOC", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADV_BUTTON_REMOVEASSOC {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADV_BUTTON_REMOVEASSOC", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADV_HYPERLINK {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADV_HYPERLINK", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADV_PROPERTYCOL {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADV_PROPERTYCOL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADV_TITLE {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADV_TITLE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADV_VALUECOL {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADV_VALUECOL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADVM_ERR_INITCLIENT {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADVM_ERR_INITCLIENT", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADVM_ERR_OPENHOMEPAGE {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADVM_ERR_OPENHOMEPAGE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETINFO {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETINFO", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_NAV_BUTTON_ASSOCIATE {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_NAV_BUTTON_ASSOCIATE", resourceCulture);
            }
        }
        
        public static string CPI_UI_PROPERTIESPAGE_NAV_TEXTBLOCK {
            get {
                return ResourceManager.GetString("CPI_UI_PROPERTIESPAGE_NAV_TEXTBLOCK", resourceCulture);
            }
        }
        
        public static string CPI_UI_WIZARD_ACV_BUTTON_CHOOSE {
            get {
                return ResourceManager.GetString("CPI_UI_WIZARD_ACV_BUTTON_CHOOSE", resourceCulture);
            }
        }
        
        public static string CPI_UI_WIZARD_ACV_BUTTON_DELTOOLTIP {
            get {
                return ResourceManager.GetString("CPI_UI_WIZARD_ACV_BUTTON_DELTOOLTIP", resourceCulture);
            }
        }
        
        public static string CPI_UI_WIZARD_ACV_TITLE {
            get {
                return ResourceManager.GetString("CPI_UI_WIZARD_ACV_TITLE", resourceCulture);
            }
        }
    }
}
