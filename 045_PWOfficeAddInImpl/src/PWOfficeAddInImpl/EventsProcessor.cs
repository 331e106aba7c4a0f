/*
 * Connects one running Office application to a document management integrator: it receives the
 * integrator's DDE events, answers ribbon and backstage callbacks, and keeps the integrated MRU
 * menu and recent list in step. CreateEventsProcessor tries each application-specific subclass in
 * turn and keeps the first whose Initialize succeeds. Initialize builds the integrator, reads the
 * application's major version, sets the culture and then loads any registered custom processors.
 * Two flags gate every integrated action: m_generalDMSOFF (switched off by the administrator, read
 * once) and m_DMSOFF (switched off by the user, and the user can turn it back on). Release undoes
 * Initialize, and it also clears the static resource manager that every instance shares.
 */
using System;
using System.Collections.Generic; //for the List
using System.Reflection;
using System.Text;
using System.Windows.Forms;

using Extensibility;
using System.Runtime.InteropServices;
using Microsoft.Win32;

using pwintegrator.Interop; //we must refer to it by unmanaged name
using System.IO;
using System.Runtime.InteropServices.ComTypes;

using System.Threading;

using System.Linq;


using Office = Microsoft.Office.Core;
using PW = pwintegrator.Interop;


namespace PWOfficeAddInImpl
{
    /// <summary>
    /// Abstract base for the per-application processors; subclasses supply opening, saving,
    /// properties and the open-document check, while this class holds the shared gating, MRU and
    /// backstage logic.
    /// </summary>
    public abstract class EventsProcessor : PW.IwpsWOdm_DDEServerEvents2
    {
        #region Members

    /// <summary>
    /// The unchecked cast keeps the 32-bit pattern of a value above int.MaxValue as a negative int,
    /// so it compares equal to COMException.ErrorCode.
    /// </summary>
    public const int UNSPECIFIED_ERROR = unchecked((int)0x80004005);
    public const int UNSPECIFIED_ERROR_EXCEL = unchecked((int)0x800A03EC);
    public const int UNSPECIFIED_ERROR_WORD = unchecked((int)0x800A16A0);

    /// <summary>
    /// Password-related COM error codes, kept as signed ints for the same comparison with
    /// COMException.ErrorCode.
    /// </summary>
    public const int WRONG_PASSW_ERROR_WORD = unchecked((int)0x800A1520);
    public const int CANCEL_PASSW_ERROR_WORD = unchecked((int)0x800A1066);

    public const int WRONG_PASSW_ERROR_PRESENTATION = unchecked((int)0xE0040603);

    const int KEY_WOW64_32KEY = 0x00000200;
    const int KEY_QUERY_VALUE = 0x0001;

    public const string StringErrorTemplate = "0x8";
    public const string StringErrorTemplateHR = "HRESULT";

    /// <summary>
    /// Predefined root key handle, typed as UIntPtr to match the hKey parameter of the RegOpenKeyEx
    /// import below.
    /// </summary>
    private UIntPtr HKEY_LOCAL_MACHINE = new UIntPtr(0x80000002);

    // Win32 functions
    [DllImport("Advapi32.dll")]
    static extern uint RegOpenKeyEx (
        UIntPtr hKey,
        string lpSubKey,
        uint ulOptions,
        int samDesired,
        out UIntPtr hRegKey);

    [DllImport("Advapi32.dll")]
    static extern uint RegCloseKey (
        UIntPtr hKey
        );

    [DllImport("advapi32.dll")]
    static extern int RegQueryValue(
        int hKey,
        string lpSubKey,
        StringBuilder lpValue,
        ref uint lpcbData);

    /// <summary>
    /// With SetLastError the Win32 error survives for Marshal.GetLastWin32Error; lpcbData gives the
    /// buffer size in bytes on input and the stored size on output.
    /// </summary>
    [DllImport("advapi32.dll", SetLastError = true)]
    static extern uint RegQueryValueEx(
        UIntPtr hKey,
        string lpValueName,
        int lpReserved,
        ref RegistryValueKind lpType,
        StringBuilder lpValue,
        ref uint lpcbData);

    [DllImport("user32.dll")]
    protected static extern bool IsWindowEnabled (IntPtr hWnd);

    [DllImport("user32.dll")]
    protected static extern IntPtr GetParent (IntPtr hWnd);

    [DllImport("user32.dll", CharSet = CharSet.Auto)]
    protected static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, String lpszClass, String lpszWindow);

    /// <summary>
    /// Used by FileInformation to tell whether a window found by title belongs to this process.
    /// </summary>
    [DllImport("user32.dll", SetLastError = true)]
    static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint lpdwProcessId);
    [DllImport("kernel32.dll")]
    static extern uint GetCurrentProcessId();

    [DllImport("user32.dll")]
    public static extern bool SetForegroundWindow(IntPtr hWnd);

    [DllImport("user32.dll")]
    public static extern IntPtr GetForegroundWindow();

    /// <summary>
    /// ODMA open-dialog option bits, combined by bitwise OR when passed to the integrator.
    /// </summary>
    protected static readonly uint ODMA_OPENDLG_NOOPENFROMDISK = 0x00000100;
    protected static readonly uint ODMA_OPENDLG_READONLY = 0x00000002;
    protected static readonly int S_OK = 0;
    protected static readonly string MRU_MENU_ITEM_NAME = "MRUItem_";
    /// <summary>
    /// Interval of the one-shot timer created in Initialize.
    /// </summary>
    protected static readonly int TIMER_PERIOD = 100; //ms

    // flags of the integrator's CloseDocument
    protected enum CloseFlags { NONE = 0, HIDE_FRAME_WINDOW = 1 }

    /// <summary>
    /// Created in Initialize with AutoReset off, so each Start produces a single Elapsed call;
    /// disposed and set to null in Release.
    /// </summary>
    protected System.Timers.Timer m_timer = null;
    /// <summary>
    /// Supplies the ribbon UI that gets invalidated after MRU, backstage and integration-state
    /// changes.
    /// </summary>
    protected OfficeConnectorBase m_parent = null;
    /// <summary>
    /// Created in Initialize; Release sets it to null only when Uninitialize does not throw a
    /// COMException.
    /// </summary>
    protected IPWIntegrator2 m_integrator = null;
    /// <summary>
    /// Empty in this class; Initialize passes it to the integrator and appends the major version to
    /// form ApplicationKey, e.g. an id plus "16" gives "&lt;id&gt;.16".
    /// </summary>
    protected string m_applicationID = "";
    /// <summary>
    /// Set once by Release and never cleared again.
    /// </summary>
    protected bool m_isAppShuttingDown = false;
    /// <summary>
    /// Null until assigned; MRUContentXML and AddDocumentToPWMRU test it for null before they use
    /// it.
    /// </summary>
    protected ProjectWiseMRUList m_projectWiseMRUList = null;
    /// <summary>
    /// Set by CreateEventsProcessor: always for Excel, and for Word and PowerPoint only when the
    /// major version is "16"; OnActionHyperlink then sends Escape before it opens an item.
    /// </summary>
    protected bool m_doSendEsc = false; //set in CreateEventsProcessor
    /// <summary>
    /// User-level switch: true means integration is off for now. OnSwitchIntegrationButtonClicked,
    /// EnableIntegration and the DMSOFF setter change it.
    /// </summary>
    protected bool m_DMSOFF = true;
    /// <summary>
    /// Administrator-level switch, read from the integrator in Initialize; no member here sets it
    /// again.
    /// </summary>
    protected bool m_generalDMSOFF = false;
    //this is very ugly hack, but it's not possible to reasonably move it up to the local events processor classes
    private  bool m_DoNotHookCommands = false;
    /// <summary>
    /// Static, so all instances share it; Release sets it to null for all of them.
    /// </summary>
    protected static ResourceManager m_resManager = new ResourceManager();
    /// <summary>
    /// Major version from GetMajorVersion, e.g. "16" for "16.0.x"; empty when the Version property
    /// could not be read.
    /// </summary>
    private string m_Version;
    bool m_isBackstageShown = false;
    /// <summary>
    /// Stored as given, but it only takes effect through LocalDialogOnCancel on versions 15 and 16.
    /// </summary>
    bool m_LocalDialogOnCancel = false;
    #endregion

        #region Initialization/Uninitialization
        protected EventsProcessor()
        {
        }

        public string Version
        {
            get { return m_Version; }
        }

        public bool DMSOFF
        {
            set { m_DMSOFF = value; }
            get { return m_DMSOFF; }
        }

        public bool GeneralDMSOFF
        {
            get { return m_generalDMSOFF; }
        }

	public bool LocalDialogOnCancel
	{
		// For any other version the stored value is ignored; with m_Version "14", for example, the
		// getter returns false even after it was set to true.
		get { if(m_Version == "15" || m_Version == "16") return m_LocalDialogOnCancel; else return false; }
		set { m_LocalDialogOnCancel = value; }
	}
 
      public bool IsBackstageShown
        {
            get => m_isBackstageShown;
            set => m_isBackstageShown = value;
        }

        /// <summary>
        /// Default lets Office run its own close command; subclasses override it to take the
        /// command over.
        /// </summary>
        public virtual void OnDocumentClose(Office.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger()) {
                cancelDefault = false;
            }
        }

        public virtual void OnNewDocument(Office.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger()) {
                cancelDefault = false;
            }
        }

        public virtual void OnDocumentSaveAs(Office.IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger()) {
                cancelDefault = false;
            }
        }

        public virtual void OnAddInStartupComplete()
        {
        }

        /// <summary>
        /// Default for processors that never report an integrated document; it drives whether the
        /// properties button is enabled.
        /// </summary>
        public virtual bool IsProjectWiseDocument()
        {
            return false;
        }

        protected virtual bool IsPossibleToInsertObject()
        {
            return false;
        }
      /// <summary>
      /// Unlike the two checks above, this one defaults to true, so the MRU menu stays enabled
      /// unless a subclass says otherwise.
      /// </summary>
      protected virtual bool IsPossibleToOpenFile()
        {
            return true;
        }

        protected virtual void OnPWInsertDocument(Office.IRibbonControl control, ref bool cancelDefault)
        {
        }

        /// <summary>
        /// Dispatches by ribbon control id; ids that match no case do nothing.
        /// </summary>
        public virtual void PWButtonClicked(Office.IRibbonControl control)
        {
            using (new ScopesLogger()) {
                bool cancelDefault = false;

                switch (control.Id) {
                    case "PWIntegrationSwitch":
                        OnSwitchIntegrationButtonClicked();
                        break;
                    case "PWDocumentProperties":
                        try {
                            OnDocumentProperties(control, ref cancelDefault);
                        }
                        catch (System.Runtime.InteropServices.COMException e) {
                            // An unspecified COM failure from the properties command is swallowed;
                            // every other COM error is rethrown to the caller.
                            if (e.ErrorCode != UNSPECIFIED_ERROR)
                                throw e;
                        }
                        break;
                    case "InsertPictureFromPW":
                    case "InsertObjectFromPW":
                        OnPWInsertDocument(control, ref cancelDefault);
                        break;
                }
            }
        }

        /// <summary>
        /// Ribbon getEnabled callback; the order of the checks decides which flags count for which
        /// control.
        /// </summary>
        public virtual bool PWButtonEnabled(Office.IRibbonControl control)
        {
            using (new ScopesLogger()) {
                // The switch can be flipped only while the administrator allows integration and no
                // integrated document is open.
                if (control.Id.Equals("PWIntegrationSwitch"))
                    return !m_generalDMSOFF && !IsAnyPWDocumentOpened();
                // The MRU menu is checked before the DMSOFF test, so it stays usable while
                // integration is switched off; clicking an item then asks whether to turn it back
                // on.
                if (control.Id.Equals("PWMRUdynMenu"))
                    return IsPossibleToOpenFile();

                // Every other integrated control is disabled while either switch is off.
                if (m_DMSOFF || m_generalDMSOFF)
                    return false;

                switch (control.Id) {
                    case "PWDocumentProperties":
                        return IsProjectWiseDocument();
                    case "InsertPictureFromPW":
                    case "InsertObjectFromPW":
                        return IsPossibleToInsertObject();
                }

                return false;
            }
        }

        #endregion

        #region DDE event handlers

        /// <summary>
        /// The older DDE event carries no read-only flag, so it is forwarded as writable (0).
        /// </summary>
        public virtual void OnDDEOpenDocument(string odmaId)
        {
            using (new ScopesLogger()) {
                OnDDEOpenDocument2(odmaId, 0);
            }
        }

        /// <summary>
        /// Any nonzero isReadOnly means read-only. Both disabled paths still open and then close
        /// the document through the integrator, with the frame window hidden, and never reach Open.
        /// </summary>
        public virtual void OnDDEOpenDocument2(string odmaId, int isReadOnly)
        {
            using (new ScopesLogger().ParamTrace("odmaId", odmaId)) {
                string fName;
                bool readOnly = (isReadOnly != 0);

                if (m_generalDMSOFF) {
                    MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled by administrator message"), m_resManager.GetLocalizedString("PW MessageBox Title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    m_integrator.OpenDocument(odmaId, out fName, ref readOnly);
                    m_integrator.CloseDocument(fName, (int)CloseFlags.HIDE_FRAME_WINDOW);
                    return;
                }

                // On Yes, integration is turned back on before Open, so the document opens
                // integrated.
                if (m_DMSOFF) {
                    DialogResult result = MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled currently message"), m_resManager.GetLocalizedString("PW MessageBox Title"),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (DialogResult.No == result) {
                        m_integrator.OpenDocument(odmaId, out fName, ref readOnly);
                        m_integrator.CloseDocument(fName, (int)CloseFlags.HIDE_FRAME_WINDOW);
                        return;
                    }
                    EnableIntegration();
                }

                // byDDE true marks this open as coming from the integrator's DDE request.
                Open(odmaId, readOnly, true); //by dde
            }
        }

        #endregion

        #region MRU methods and events

        /// <summary>
        /// Runs only for items stored as read-only. If the document is writable and the user
        /// answers No, readOnly becomes false; if it is not writable, the flag stays true with no
        /// prompt.
        /// </summary>
        private void CheckDocumentAvalability(string odmaId, ref bool readOnly)
        {
            using (new ScopesLogger().ParamTrace("odmaId", odmaId)) {
                if (!readOnly) //if R/O was originally pressed there is no sense in checking state
                    return;

                if (!m_integrator.IsDocumentWriteable(odmaId))
                    return;

                if (DialogResult.No == MessageBox.Show(m_resManager.GetLocalizedString("Open from MRU Message"), m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    readOnly = false;
            }
        }

        /// <summary>
        /// Default ignores filePath and opens by ODMA id with byDDE false; subclasses can use the
        /// resolved path.
        /// </summary>
        protected virtual void OpenMRUItem(string odmaId, string filePath, bool readOnly)
        {
            using (new ScopesLogger()) {
                Open(odmaId, readOnly, false);  //NOT by dde
            }
        }

        /// <summary>
        /// Click handler for buttons built by MRUContentXML; it goes through the same two-switch
        /// gate as a DDE open before it touches the list.
        /// </summary>
        public void OnMRUItemClick(Office.IRibbonControl control)
        {
            using (new ScopesLogger()) {
                if (m_generalDMSOFF) {
                    MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled by administrator message"), m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                if (m_DMSOFF) {
                    DialogResult result = MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled currently message"), m_resManager.GetLocalizedString("PW MessageBox Title"),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (DialogResult.No == result)
                        return;

                    EnableIntegration();
                }

                // Recovers the list index from the button id, e.g. "MRUItem_3" gives 3, which
                // matches the ids that MRUContentXML assigns.
                int itemIdx = Convert.ToInt32(control.Id.Replace(MRU_MENU_ITEM_NAME, ""));
                ProjectWiseMRUList.MRUItem mruItem = m_projectWiseMRUList.GetAt(itemIdx);
                string odmaId = mruItem.m_path;
                // The path is resolved before the read-only check, but it is only handed on to
                // OpenMRUItem here.
                string filePath = m_integrator.GetDocumentPathByODMAId(odmaId);
                CheckDocumentAvalability(odmaId, ref mruItem.m_readOnly);
                OpenMRUItem(odmaId, filePath, mruItem.m_readOnly);
            }
        }

        #endregion

        /// <summary>
        /// Reads the application's properties through late binding, so one method serves every
        /// Office host without a typed reference.
        /// </summary>
        protected virtual string GetMajorVersion(object officeApplication) {
            using (new ScopesLogger()) {
                string fullVersionString = string.Empty;
                try {
                    // If this fails, fullVersionString stays empty and the method returns an empty
                    // string.
                    fullVersionString = officeApplication.GetType().InvokeMember("Version",
                                                                     System.Reflection.BindingFlags.GetProperty,
                                                                     null, officeApplication, null).ToString();
                }
                catch (Exception ex) {
                    ScopesLogger.WriteErrorException(ex, "Cannot invoke application version");
                }

                string appName = string.Empty;
                try {
                    // appName is reused to hold each logged property in turn; these reads only
                    // affect the log, and a failure here stops the logging but leaves the result
                    // unchanged.
                    appName = officeApplication.GetType().InvokeMember("Name",
                                                                        System.Reflection.BindingFlags.GetProperty,
                                                                        null, officeApplication, null).ToString();
                    ScopesLogger.WriteWarning("Application info - Name: " + appName);
                    ScopesLogger.WriteWarning("Application info - Version: " + fullVersionString);
                    // Build is logged only when Version has fewer than three dot-separated parts,
                    // e.g. "16.0" has two, so the build number is logged as well.
                    if (fullVersionString.Split('.').Length < 3) {
                        appName = officeApplication.GetType().InvokeMember("Build",
                                                                            System.Reflection.BindingFlags.GetProperty,
                                                                            null, officeApplication, null).ToString();
                        ScopesLogger.WriteWarning("Application info - Build: " + appName);
                    }
                    appName = officeApplication.GetType().InvokeMember("Path",
                                                                        System.Reflection.BindingFlags.GetProperty,
                                                                        null, officeApplication, null).ToString();
                    ScopesLogger.WriteWarning("Application info - Path: " + appName);
                    appName = officeApplication.GetType().InvokeMember("OperatingSystem",
                                                                        System.Reflection.BindingFlags.GetProperty,
                                                                        null, officeApplication, null).ToString();
                    ScopesLogger.WriteWarning("Application info - OperatingSystem: " + appName);
                }
                catch (Exception ex) {
                    ScopesLogger.WriteWarnException(ex, "Cannot fully log Office application info");
                }

                // The first dot-separated part, e.g. "16.0.4266" gives "16"; a Version without
                // dots is returned whole.
                return fullVersionString.Split('.')[0];
            }
        }

        /// <summary>
        /// AssemblyResolve handler for satellite resource assemblies; returning null leaves the
        /// request to other handlers or lets it fail as usual.
        /// </summary>
        private static Assembly LocalizationResolver(object sender, ResolveEventArgs args) {
            using (new ScopesLogger()) {
                if (!string.Equals(m_resManager.CultureCode, "en")) {
                    // resources sattellite assembly has .resource suffix
                    string moduleName = Assembly.GetExecutingAssembly().GetName().Name.ToLower() + ".resources";
                    // The lowercase comparison makes the match case-insensitive; the request name
                    // begins with the simple name plus ".resources" and may carry version and
                    // culture after it.
                    if (args.Name.ToLower().StartsWith(moduleName)) {
                        // resources don't need to loaded precisely from add-in location, but it should be safer
                        string modulePath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                        // sattellite assembly has same name as master assembly
                        string filePath = System.IO.Path.Combine(modulePath, m_resManager.CultureCode + "\\" + moduleName + ".dll");
                        if (System.IO.File.Exists(filePath))
                            return Assembly.LoadFrom(filePath);
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Subclasses call this and may throw EventsProcessorInitializationException, which makes
        /// CreateEventsProcessor move on to the next application type.
        /// </summary>
        protected virtual void Initialize(object officeApplication, OfficeConnectorBase parent, object addInObject) {
            using (new ScopesLogger()) {
                m_timer = new System.Timers.Timer();
                m_timer.Elapsed += new System.Timers.ElapsedEventHandler(this.TimerCallback);
                m_timer.Interval = TIMER_PERIOD;
                m_timer.AutoReset = false;

                m_parent = parent;
                m_integrator = new PWIntegratorClass();
                // The integrator gets this object as its DDE event sink, so OnDDEOpenDocument and
                // OnDDEOpenDocument2 are called by it.
                m_integrator.Initialize(m_applicationID, this);

                // The version is read before ApplicationKey and before CommandHandling_SetDefault,
                // because both depend on it.
                m_Version = GetMajorVersion(officeApplication);
                m_integrator.ApplicationKey = m_applicationID + "." + m_Version;
                m_resManager.SetCulture(m_integrator.CurrentWinCultureCode);

                // bind to event after resource manager is initialized (what could be resolved probably)
                AppDomain.CurrentDomain.AssemblyResolve += LocalizationResolver;

                m_generalDMSOFF = m_integrator.GeneralDMSOFF;
                // When the administrator has disabled integration the user flag is forced false,
                // so PWButtonEnabled and the open paths report only the administrator's state.
                m_DMSOFF = !m_generalDMSOFF && m_integrator.DMSOFF;
                IsBackstageShown = false;
                //we don't need another COM proxy, the reference we already use for DDE events is enough
                Office.COMAddIn comAddIn = (addInObject as Office.COMAddIn);
                // Publishing the integrator through the COM add-in's Object property makes it
                // reachable by other code through the application's COMAddIns collection.
                if (null != comAddIn)
                    comAddIn.Object = m_integrator;
                CommandHandling_SetDefault();
                // Runs last, because custom processors receive this fully initialized instance and
                // the integrator's culture.
                LoadCustomProcessors(officeApplication);
            }
        }

        /// <summary>Where the add-ins that extend this one register their custom events processors: one value each, the processor's assembly-qualified type name.</summary>
        public const string CustomProcessorsKey = @"Software\Bentley\PWOfficeAddIn\CustomEventsProcessors";

        /// <summary>
        /// Filled by LoadCustomProcessors in registry value order; a processor that throws during
        /// loading is left out.
        /// </summary>
        readonly List<PWOfficeAddIn.CustomEventsProcessorInt> m_customProcessors = new List<PWOfficeAddIn.CustomEventsProcessorInt>();

        /// <summary>The registered custom events processors that took this application.</summary>
        public IList<PWOfficeAddIn.CustomEventsProcessorInt> CustomProcessors
        {
            get { return m_customProcessors; }
        }

        /// <summary>
        /// Each value under the current user's key names one processor type; a missing key means no
        /// custom processors.
        /// </summary>
        void LoadCustomProcessors(object officeApplication)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(CustomProcessorsKey))
            {
                if (null == key)
                    return;
                foreach (string name in key.GetValueNames())
                {
                    try
                    {
                        // A value that is not a string makes this cast throw; the catch below logs
                        // it and moves on to the next value.
                        string typeName = (string)key.GetValue(name);
                        // beside this add-in when the host's folder does not hold it
                        Type type = Type.GetType(typeName) ?? Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(GetType().Assembly.Location),
                            typeName.Substring(typeName.IndexOf(',') + 1).Trim() + ".dll")).GetType(typeName.Split(',')[0].Trim(), true);
                        PWOfficeAddIn.CustomEventsProcessorInt processor = (PWOfficeAddIn.CustomEventsProcessorInt)Activator.CreateInstance(type);
                        // Initialize comes before Add, so a processor that rejects this
                        // application throws and is never listed.
                        processor.Initialize(officeApplication, this);
                        processor.SetResourceCulture(m_integrator.CurrentWinCultureCode);
                        m_customProcessors.Add(processor);
                    }
                    catch (Exception ex)
                    {
                        // a processor of another application refuses this one
                        ScopesLogger.WriteWarnException(ex, "EventsProcessor.LoadCustomProcessors, " + name + " not loaded");
                    }
                }
            }
        }


        /// <summary>
        /// Resets command hooking to the default for this version: off for 15 and 16, on for every
        /// other value.
        /// </summary>
        public void CommandHandling_SetDefault() 
        {
            using (new ScopesLogger()) {
                m_DoNotHookCommands = (m_Version == "15" || m_Version == "16");
            }
        }

        /// <summary>
        /// Lets callers override that default at run time; the value is stored inverted in
        /// m_DoNotHookCommands.
        /// </summary>
        public bool CommandHandling_Enabled
        {
            get { return !m_DoNotHookCommands; }
            set { m_DoNotHookCommands = !value; }
        }

        /// <summary>
        /// Default empty string means this processor adds no custom ribbon XML for the given id.
        /// </summary>
        public virtual string CustomRibbonUI(string ribbonID)
        {
            return "";
        }

        /// <summary>
        /// Builds the MRU dynamic menu XML from a localized template; when no MRU list exists the
        /// template is returned unchanged.
        /// </summary>
        public virtual string MRUContentXML(Office.IRibbonControl control) {
            using (new ScopesLogger()) {
                string tpl = m_resManager.GetParsedString("Microsoft_Office_MRU_Template");
                if (null == m_projectWiseMRUList)
                    return tpl;

                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                doc.LoadXml(tpl);

                System.Xml.XmlElement xmlItemButton;
                System.Xml.XmlAttribute xmlItemAttrId;
                // An empty list yields one disabled button so the menu does not render empty; its
                // id is the bare prefix.
                if (0 == m_projectWiseMRUList.Count) {
                    xmlItemButton = doc.CreateElement("button", doc.DocumentElement.NamespaceURI);
                    xmlItemAttrId = doc.CreateAttribute("id");
                    System.Xml.XmlAttribute xmlItemAttrEnabled = doc.CreateAttribute("enabled");
                    xmlItemAttrId.Value = MRU_MENU_ITEM_NAME;
                    xmlItemAttrEnabled.Value = "false";
                    xmlItemButton.Attributes.Append(xmlItemAttrId);
                    xmlItemButton.Attributes.Append(xmlItemAttrEnabled);
                    // Buttons go under doc.FirstChild, so the template's first node must be the
                    // menu element itself.
                    doc.FirstChild.AppendChild(xmlItemButton);
                    return doc.OuterXml;
                }

                for (int i = 0; i < m_projectWiseMRUList.Count; i++) {
                    xmlItemButton = doc.CreateElement("button", doc.DocumentElement.NamespaceURI);
                    xmlItemAttrId = doc.CreateAttribute("id");
                    System.Xml.XmlAttribute xmlItemAttrLabel = doc.CreateAttribute("label");
                    System.Xml.XmlAttribute xmlItemAttrAction = doc.CreateAttribute("onAction");
                    // The id carries the zero-based index that OnMRUItemClick parses back out.
                    xmlItemAttrId.Value = MRU_MENU_ITEM_NAME + Convert.ToString(i);
                    xmlItemAttrAction.Value = "OnMRUItemClick";
                    // Only the first nine items get keyboard accelerators: index 0 becomes "&1
                    // name" and index 8 "&9  name", while index 9 and later get three spaces so
                    // their names still line up.
                    if (i < 9)
                        xmlItemAttrLabel.Value = "&" + (Convert.ToString(i + 1)) + "  ";
                    else
                        xmlItemAttrLabel.Value = "   ";

                    xmlItemAttrLabel.Value += m_projectWiseMRUList.GetAt(i).m_name;

                    xmlItemButton.Attributes.Append(xmlItemAttrId);
                    xmlItemButton.Attributes.Append(xmlItemAttrLabel);
                    xmlItemButton.Attributes.Append(xmlItemAttrAction);
                    doc.FirstChild.AppendChild(xmlItemButton);
                }

                return doc.OuterXml;
            }

        }

        /// <summary>
        /// Returns false and leaves the list alone when there is no integrator or list, or when the
        /// path has no ODMA id, which is how a document outside the integration is rejected.
        /// </summary>
        protected virtual bool AddDocumentToPWMRU(string path, string name, bool readOnly) {
            using (new ScopesLogger().ParamTrace("path", path).ParamTrace("name", name)) {
                if (null == m_integrator || null == m_projectWiseMRUList)
                    return false;
                string odmaId = m_integrator.GetDocumentODMAId(path);
                if (null == odmaId || 0 == odmaId.Length)
                    return false;
                // The display name is passed for both name arguments of Add.
                m_projectWiseMRUList.Add(odmaId, name, name, readOnly);

                // Invalidating forces the ribbon to call back for the menu, the tab and the recent
                // items, so the new entry shows up.
                if (null != m_parent.GetRibbonUI()) {
                    m_parent.GetRibbonUI().InvalidateControl("PWMRUdynMenu");
                    m_parent.GetRibbonUI().InvalidateControl("tabProjectWise");
                    RefreshRecentListItems();
                }

                return true;
            }
        }

        /// <summary>
        /// The order matters: the resolver is unhooked before the resource manager it reads is set
        /// to null.
        /// </summary>
        public virtual void Release() {
            using (new ScopesLogger()) {
                m_isAppShuttingDown = true;

                AppDomain.CurrentDomain.AssemblyResolve -= LocalizationResolver;
                if (null != m_timer) {
                    m_timer.Dispose();
                    m_timer = null;
                }

                if (null != m_integrator) {
                    try {
                        m_integrator.Uninitialize();
                        m_integrator = null;
                    }
                    catch (COMException ce) {
                        ScopesLogger.WriteWarnException(ce, "ComException on integrator.Uninitialize");
                    }
                }

                // The field is static, so GetResourceManager returns null from now on, for every
                // instance.
                m_resManager = null;
                GC.Collect();
            }
        }

        public virtual void OnBeginShutdown() {
            using (new ScopesLogger()) {
            }
        }

        /// <summary>
        /// Tries each application type in a fixed order and returns the first one that initializes;
        /// only the three caught exception types move on to the next try, any other propagates, and
        /// null means none matched.
        /// </summary>
        public static EventsProcessor CreateEventsProcessor(object officeApplication, OfficeConnectorBase parent, object addInObject) {
            using (new ScopesLogger()) {
                // Word must be tested first because WordEventsProcessor 
                // actually can be created for Excel documents 
                // but all BeforeCommand events will not be called for Excel documents (toolbar will not be automatically added)
                try {
                    WordEventsProcessor wordEventsProcessor = new WordEventsProcessor();
                    wordEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    ScopesLogger.WriteTrace("Created Word event processor");
                    // The Escape flag is set after Initialize, because Version is known only then.
                    if (wordEventsProcessor.Version == "16")
                        wordEventsProcessor.m_doSendEsc = true;
                    return wordEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered and singleton object can not be created
                    // therefore WordEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                }

                try {
                    ExcelEventsProcessor excelEventsProcessor = new ExcelEventsProcessor();
                    excelEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    ScopesLogger.WriteTrace("Created Excel event processor");
                    excelEventsProcessor.m_doSendEsc = true;
                    return excelEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered and singleton object can not be created
                    // therefore ExcelEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                }

                try {
                    PowerPointEventsProcessor powerPointEventsProcessor = new PowerPointEventsProcessor();
                    powerPointEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    if (powerPointEventsProcessor.Version == "16")
                        powerPointEventsProcessor.m_doSendEsc = true;
                    ScopesLogger.WriteTrace("Created PowerPoint event processor");
                    return powerPointEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered && singleton object can not be created
                    // therefore PowerPointEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                    // therefore PowerPointEventsProcessor can not be created too
                }

                try {
                    VisioEventsProcessor visioEventsProcessor = new VisioEventsProcessor();
                    visioEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    ScopesLogger.WriteTrace("Created Visio event processor");
                    return visioEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered && singleton object can not be created
                    // therefore VisioEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                    // therefore VisioEventsProcessor can not be created too
                }

                try {
                    MSProjectEventsProcessor projectEventsProcessor = new MSProjectEventsProcessor();
                    projectEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    ScopesLogger.WriteTrace("Created MSProject event processor");
                    return projectEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered and singleton object can not be created
                    // therefore MSProjectEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                    // therefore MSProjectEventsProcessor can not be created too
                }

                try {
                    Outlook12EventsProcessor outlookEventsProcessor = new Outlook12EventsProcessor();
                    outlookEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    ScopesLogger.WriteTrace("Created Outlook12 event processor");
                    return outlookEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered and singleton object can not be created
                    // therefore OutlookEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                    // therefore OutlookEventsProcessor can not be created too
                }

                try {
                    Outlook14EventsProcessor outlookEventsProcessor = new Outlook14EventsProcessor();
                    outlookEventsProcessor.Initialize(officeApplication, parent, addInObject);
                    ScopesLogger.WriteTrace("Created Outlook14 event processor");
                    return outlookEventsProcessor;
                }
                catch (EventsProcessorInitializationException) {
                }
                catch (TypeInitializationException) {
                    // DDE Server is not registered and singleton object can not be created
                    // therefore OutlookEventsProcessor can not be created too
                }
                catch (System.IO.FileNotFoundException) {
                    // Office UI type libraries are not registered and DDEServer can not be intialized
                    // therefore OutlookEventsProcessor can not be created too
                }

                return null;
            }
        }

        /// <summary>
        /// A System.Timers.Timer with no synchronizing object raises Elapsed on a thread-pool
        /// thread, so overrides must not touch the UI directly; the base only stops the timer.
        /// </summary>
        public virtual void TimerCallback(Object source, EventArgs e) {
            using (new ScopesLogger()) {
                m_timer.Stop();
            }
        }

        /// <summary>
        /// Maps a recent-list control id to a zero-based index, e.g. "itm_3" gives 2. Only the part
        /// after the first underscore is parsed, and a missing or non-numeric part gives -1.
        /// </summary>
        private int GetRecentItemIndex(Microsoft.Office.Core.IRibbonControl control) {
            using (new ScopesLogger()) {
                // control.Id == "itm_N" where N = 1, 2, 3......
                string[] tmp = control.Id.Split('_');
                if (tmp.Length < 2)
                    return -1;

                int idx = -1;
                // "itm_0" also gives -1 here, so it is treated the same as an id that cannot be
                // parsed.
                if (int.TryParse(tmp[1], out idx))
                    return idx - 1;

                return -1;
            }
        }

        /// <summary>
        /// A slot is visible only while the list holds more entries than its index: with three
        /// items, itm_1 to itm_3 show and itm_4 is hidden.
        /// </summary>
        public bool OnGetVisible(Microsoft.Office.Core.IRibbonControl control) {
            using (new ScopesLogger()) {
                int idx = GetRecentItemIndex(control);
                if (-1 == idx)
                    return false;

                return m_projectWiseMRUList.Count > idx;
            }
        }

        public string OnGetLabel(Microsoft.Office.Core.IRibbonControl control) {
            using (new ScopesLogger()) {
                int idx = GetRecentItemIndex(control);
                if (-1 == idx)
                    return String.Empty;

                ProjectWiseMRUList.MRUItem item = m_projectWiseMRUList.GetAt(idx);
                if (null == item)
                    return String.Empty;

                return item.m_name;
            }
        }

        /// <summary>
        /// Backstage recent-item action. An item whose path does not resolve returns silently
        /// before any prompt, and then comes the same two-switch gate as the MRU menu.
        /// </summary>
        public void OnActionHyperlink(Microsoft.Office.Core.IRibbonControl control) {
            using (new ScopesLogger()) {
                int idx = GetRecentItemIndex(control);
                if (-1 == idx)
                    return;

                ProjectWiseMRUList.MRUItem mruItem = m_projectWiseMRUList.GetAt(idx);
                string odmaId = mruItem.m_path;
                string filePath = m_integrator.GetDocumentPathByODMAId(odmaId);
                if (string.IsNullOrEmpty(filePath))
                    return;

                if (m_generalDMSOFF) {
                    MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled by administrator message"), m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                if (m_DMSOFF) {
                    DialogResult result = MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled currently message"), m_resManager.GetLocalizedString("PW MessageBox Title"),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (DialogResult.No == result)
                        return;

                    // Same effect as EnableIntegration, except that the ribbon controls are not
                    // refreshed here.
                    m_integrator.DMSOFF = m_DMSOFF = false;
                    EnableEvents(true);
                }

                CheckDocumentAvalability(odmaId, ref mruItem.m_readOnly);

                // When the flag is set, Escape closes the backstage view, and DoEvents lets it be
                // processed before the document opens.
                if (m_doSendEsc)
                    SendKeys.Send("{ESC}");
                Application.DoEvents();

                OpenMRUItem(odmaId, filePath, mruItem.m_readOnly);
            }
        }

        /// <summary>
        /// Invalidating the tab and every recent slot makes the ribbon query visibility and labels
        /// again each time the backstage opens.
        /// </summary>
        public void OnBackStageShow(Object contextObject) {
            using (new ScopesLogger()) {
                IsBackstageShown = true;
                m_parent.GetRibbonUI().InvalidateControl("tabProjectWise");
                RefreshRecentListItems();
            }
        }

        public void OnBackstageHide(Object contextObject) {
            using (new ScopesLogger()) {
                IsBackstageShown = false;
            }
        }

        public ResourceManager GetResourceManager() {
            return m_resManager;
        }

        /// <summary>
        /// Hook for subclasses to attach or detach application events; the base does nothing, so
        /// switching integration has no event effect here.
        /// </summary>
        protected virtual void EnableEvents(bool state) {
        }

        // Processing of the Windows messages that the application's message filter lets through (Visio: documents saved
        // outside the add-in's events are reported to the DMS).
        protected virtual void WindowsMessageFilterProcessing() {
        }

        public virtual void ExecuteSaveAs() {
        }

        protected virtual void UpdateRibbonCtls() {
        }

        /// <summary>
        /// Turns integration on in both places, the integrator and the local flag, then re-enables
        /// events and refreshes the ribbon controls.
        /// </summary>
        public void EnableIntegration() {
            using (new ScopesLogger()) {
                m_integrator.DMSOFF = m_DMSOFF = false;
                EnableEvents(true);
                UpdateRibbonCtls();
            }
        }

        /// <summary>
        /// Flips the user switch, pushes it to the integrator, enables or disables events to match,
        /// and redraws the whole ribbon so PWButtonEnabled is asked again.
        /// </summary>
        private void OnSwitchIntegrationButtonClicked() {
            using (new ScopesLogger()) {
                m_DMSOFF = !m_DMSOFF;
                m_integrator.DMSOFF = m_DMSOFF;
                EnableEvents(!m_DMSOFF);
                //Need to redraw Ribbon
                m_parent.GetRibbonUI().Invalidate();
            }
        }

        #region Operation
        /// <summary>
        /// Gate for integrated commands: false under the administrator switch or when the user
        /// declines; on Yes integration is turned on and it returns true.
        /// </summary>
        public bool CanExecuteIntegratedAction() {
            using (new ScopesLogger()) {
                if (GeneralDMSOFF) {
                    MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled by administrator message"), m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return false;
                }
                if (m_DMSOFF) {
                    DialogResult result = MessageBox.Show(m_resManager.GetLocalizedString("Integration is disabled message continue"), m_resManager.GetLocalizedString("PW MessageBox Title"),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (DialogResult.No == result) {
                        return false;
                    }
                    EnableIntegration();
                }
                return true;
            }
        }
        public abstract void OnDocumentOpen(Office.IRibbonControl control, ref bool cancelDefault);
        public abstract void OnDocumentSave(Office.IRibbonControl control, ref bool cancelDefault);
        protected abstract void OnDocumentProperties(Office.IRibbonControl control, ref bool cancelDefault);

        /// <summary>
        /// DDE opens pass byDDE true and MRU opens pass false, so implementations can tell the two
        /// entry points apart.
        /// </summary>
        public abstract void Open(string odmaId, bool readOnly, bool byDDE = false);

        /// <summary>
        /// Matches the ribbon command handlers, so Shortcut can run any of them.
        /// </summary>
        protected delegate void RibbonCommand(Office.IRibbonControl control, ref bool cancelDefault);

        // a keyboard shortcut runs the ribbon's command; true when the add-in took it over (Office's own is cancelled)
        protected bool Shortcut(RibbonCommand command)
        {
            using (new ScopesLogger()) {
                bool cancelDefault = false;
                // The control is null for shortcuts, so any command passed here must work without
                // a ribbon control.
                command(null, ref cancelDefault);
                return cancelDefault;
            }
        }
        public abstract bool IsAnyPWDocumentOpened();

        /// <summary>
        /// Passes an option string through SetDocumentInfo with an empty document id and the title
        /// info type.
        /// </summary>
        public void DenyOpenFromDiskButtonForNextOpen()
        {
            using (new ScopesLogger()) {
                m_integrator.SetDocumentInfo("", OdmaDocumentInfoTypes.odmTitle, "DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN=YES");
            }
        }
        #endregion

        #region SaveAs
        /// <summary>
        /// When true, callers may route a plain save through the integrated Save As; the base never
        /// asks for that.
        /// </summary>
        public virtual bool UseIntegratedSaveAsInsteadSave
        {
            get { return false; }
        }

        /// <summary>
        /// Default lets Office show its own Save As backstage page.
        /// </summary>
        public virtual bool ShowBackstageSaveAs(ref bool cancelDefault)
        {
            using (new ScopesLogger()) {
                cancelDefault = false;
                return true;
            }
        }
        #endregion

        #region Backstage
        public virtual void CloseBackstage()
        {
            using (new ScopesLogger()) {
                // Escape closes the backstage view; DoEvents processes the key before the caller
                // goes on.
                SendKeys.Send("{ESC}");
                Application.DoEvents();
            }
        }
        #endregion

        #region Recent List
        /// <summary>
        /// Invalidates itm_1 up to itm_MAX_MRULIST_CNT, so OnGetVisible and OnGetLabel run again
        /// for every slot.
        /// </summary>
        public virtual void RefreshRecentListItems()
        {
            using (new ScopesLogger()) {
                for (int i = 1; i <= ProjectWiseMRUList.MAX_MRULIST_CNT; i++)
                    m_parent.GetRibbonUI().InvalidateControl("itm_" + i);
            }
        }
        #endregion

        #region Recording
        /// <summary>
        /// An empty or null path records plain command usage; otherwise the usage is tied to that
        /// document.
        /// </summary>
        protected void RecordFeature(string featureId, string filePath = "")
        {
            using (new ScopesLogger()) {
                if (string.IsNullOrEmpty(filePath))
                    m_integrator.RecordFeatureCommandUsage(featureId);
                else
                    m_integrator.RecordFeatureCommandUsageByDocPath(featureId, filePath);
            }
        }
        #endregion

        #region Nested types
        /// <summary>
        /// Value type that pairs a file name with its window and save state; hWnd is readonly and
        /// fixed by the constructor.
        /// </summary>
        protected struct FileInformation
        {
            public string fileName;
            public readonly IntPtr hWnd;
            public bool savingToFS;
            public bool dialogShown;
            public string origFileName;
            public DateTime LastWriteTime;

            /// <summary>
            /// Searches top-level windows with the given title and keeps the first whose process id
            /// is the current one; when none matches, FindWindowEx returns zero, the loop ends and
            /// hWnd stays zero.
            /// </summary>
            public FileInformation(string fileNameToCheck, string windowTitle, bool saveToFS, string origFileName)
            {
                // take the first window with this title that belongs to the current process
                uint windowProcessId = 0;
                IntPtr window = IntPtr.Zero;
                do {
                    window = FindWindowEx(IntPtr.Zero, window, null, windowTitle);
                    GetWindowThreadProcessId(window, out windowProcessId);
                } while (window != IntPtr.Zero && windowProcessId != GetCurrentProcessId());

                hWnd = window;
                fileName = fileNameToCheck;
                savingToFS = saveToFS;
                dialogShown = false;
                this.origFileName = origFileName;
                // DateTime.MinValue stands for "no write time recorded".
                LastWriteTime = DateTime.MinValue;
            }

            /// <summary>
            /// Same window search, with an empty original file name.
            /// </summary>
            public FileInformation(string fileNameToCheck, string windowTitle, bool saveToFS)
                : this(fileNameToCheck, windowTitle, saveToFS, "")
            {
            }

            /// <summary>
            /// Uses the handle the caller supplies instead of searching by title.
            /// </summary>
            public FileInformation(string fileNameToCheck, IntPtr windowHandle)
            {
                hWnd = windowHandle;
                fileName = fileNameToCheck;
                savingToFS = false;
                dialogShown = false;
                origFileName = "";
                LastWriteTime = DateTime.MinValue;
            }

            /// <summary>
            /// No window is tied to the file; only the original file name is kept.
            /// </summary>
            public FileInformation(string fileNameToCheck, string origFileName)
            {
                hWnd = IntPtr.Zero;
                fileName = fileNameToCheck;
                savingToFS = false;
                dialogShown = false;
                this.origFileName = origFileName;
                LastWriteTime = DateTime.MinValue;
            }

            /// <summary>
            /// No window is tied to the file; it stores the last write time the caller supplies.
            /// </summary>
            public FileInformation(string fileNameToCheck, DateTime lastWriteTime)
            {
                hWnd = IntPtr.Zero;
                fileName = fileNameToCheck;
                savingToFS = false;
                dialogShown = false;
                origFileName = "";
                LastWriteTime = lastWriteTime;
            }
        }

        /// <summary>
        /// Thrown by subclass initialization when the host is not their application;
        /// CreateEventsProcessor catches it and tries the next type.
        /// </summary>
        protected class EventsProcessorInitializationException : Exception
        {
            public EventsProcessorInitializationException(string message)
                : base(message)
            { }
            public EventsProcessorInitializationException(string message, System.Exception innerException)
                : base(message, innerException)
            { }
        }
        #endregion
    }
}
