/*
 * Hosts a set of document views in a WinForms control, with a toolbar, a filter box and an
 * optional preview pane, and tracks a table of managed documents that the views read through this
 * control. Initialise builds the views chosen by flags and puts them in the left split panel.
 * AddView gives each view a toolbar button, and the checked button marks the active view. Document
 * details come from an IDocumentsInfoProvider, keyed by the Guids in m_hManagedDocuments, and each
 * Guid maps category names to mapped IDs. Commands pass through the registered handlers before and
 * after they run. Two timers coalesce work: one refreshes the active view after changes, and the
 * other refreshes the preview after the selection settles.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using SessionFileMgr;
using System.Threading;
using System.Globalization;
using aaCmdTarget;

namespace SessionFileMgr
{
    /// <summary>
    /// The attribute keeps the class out of COM type export, and the class implements both manager
    /// interfaces itself, so one instance serves as the whole API.
    /// </summary>
    [ComVisibleAttribute(false)]
    public class SFMFormMain : Control, ISessionFileMgrNet, ISessionFileMgr
    {
        /// <summary>
        /// A single extractor is shared by every instance, and getPreview sets its DesiredSize
        /// before each thumbnail request, so the size is per-call state kept on a shared object.
        /// </summary>
        static ThumbnailExtractor s_ThumbExtractor = new ThumbnailExtractor();

        #region designer members
        private System.Windows.Forms.ToolStrip toolStrip1;
        private System.Windows.Forms.Timer timerUpdate;
        private System.Windows.Forms.ToolStripLabel toolStripLabel1;
        private System.Windows.Forms.ImageList imageListStdIcons;
        private System.Windows.Forms.SplitContainer splitContainer;
        private System.Windows.Forms.ToolStripButton tsbPreview;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.Timer timerRefreshPreview;
        private System.Windows.Forms.ToolStripComboBox toolStripTextBox1;
        private System.ComponentModel.IContainer components = null;
        #endregion

        #region private members
        /// <summary>
        /// Holds the views in the order they were added. ViewsList hands out a copy of this list,
        /// and Uninitialise sets it to null.
        /// </summary>
        private System.Collections.ArrayList			m_hViews = new ArrayList();

        /// <summary>
        /// Set at the end of Initialise, so a second call to Initialise returns at once.
        /// </summary>
        private bool									bInitialised = false;
        private ISFMPreviewNet						m_preview = null;
        /// <summary>
        /// Set only when Initialise creates the recent list view. It is the same object as that
        /// view, cast to its list interface for MIME, ODMA and preview lookups.
        /// </summary>
        private IRecentList							m_recent = null;


        /// <summary>
        /// Holds one toolbar button per view, and each button's Tag holds its view. The checked
        /// button marks the active view, which Refresh redraws.
        /// </summary>
        private System.Collections.ArrayList			m_ViewButtons = new ArrayList();
        /// <summary>
        /// Commands in registration order. AddCommand also pushes each one to the views that exist
        /// at that moment.
        /// </summary>
        private System.Collections.ArrayList			m_aCommands = new ArrayList();
        /// <summary>
        /// Handlers are asked in order before a command runs, and each one is told the outcome
        /// afterwards.
        /// </summary>
        private System.Collections.ArrayList			m_aEventHandlers = new ArrayList();
        /// <summary>
        /// Owner window for the popup form that Show opens. It stays null until SetParent is
        /// called.
        /// </summary>
        private HWNDWrapper							m_Parent = null;
        /// <summary>
        /// Can be assigned only once, through SetDocInfoProvider.
        /// </summary>
        private IDocumentsInfoProvider					m_diprovider = null;
        /// <summary>
        /// Last non-empty result of getDocumentsFiles, with null entries removed, returned again
        /// while m_lastReturnedTime is recent.
        /// </summary>
        private System.Collections.ArrayList			m_lastReturned = null;
        /// <summary>
        /// Stored in DateTime ticks, which are units of 100 ns, so the 400-tick window in
        /// getDocumentsFiles lasts 40 microseconds.
        /// </summary>
        private long									m_lastReturnedTime = -1;
        /// <summary>
        /// When set, IsCmdEnabled rejects any command that changes the DMS.
        /// </summary>
        private bool									bDMSChangeDisabled = false;
        /// <summary>
        /// When set, IsCmdEnabled rejects any command that changes a local document.
        /// </summary>
        private bool									bFileChangeDisabled = false;
        /// <summary>
        /// Maps each document Guid to a Hashtable that maps a category string to a mapped ID
        /// string. For example, one Guid can map "ACAD" to one ID and "ODMA" to another.
        /// </summary>
        private System.Collections.Hashtable			m_hManagedDocuments = new Hashtable();
        /// <summary>
        /// Filled by NativeMethods.GetCurrentSession2 each time a document entry is created.
        /// </summary>
        private long                                    m_LastPwSession = 0;
       
        private SFMForm                                 sfmForm = null;

        /// <summary>
        /// Document most recently reported through documentSelectedInView. The preview shows this
        /// document when it refreshes, and switching views resets it to null.
        /// </summary>
        private ISFMDocInfo                            m_LastDocSelected = null;
        private string m_sAppID = "";
        /// <summary>
        /// Preview providers are tried in the order they were registered, after the thumbnail
        /// extractor fails.
        /// </summary>
        private System.Collections.ArrayList m_aPreviewProviders = new ArrayList();

        #endregion

        [ComVisibleAttribute(false)]
        class LocaleSelector : IDisposable
        {
            CultureInfo m_cultureInfo;
            /// <summary>
            /// Becomes true only after the culture has been switched, so Dispose restores the
            /// culture only when it was changed.
            /// </summary>
            bool m_needRevertCulture = false;

            /// <summary>
            /// Static cache shared by all instances. An empty value means the code has not been
            /// resolved yet.
            /// </summary>
            private static string m_cultureCode = "";
            public LocaleSelector()
            {
                // LocalizedStrings.Culture is set here and Dispose does not reset it, so it keeps
                // the chosen culture after the block ends.
                LocalizedStrings.Culture = new CultureInfo(CultureCode);
                m_cultureInfo = Thread.CurrentThread.CurrentUICulture;
                Thread.CurrentThread.CurrentUICulture = LocalizedStrings.Culture;
                m_needRevertCulture = true;
            }

            public void Dispose()
            {
                if (m_needRevertCulture)
                    Thread.CurrentThread.CurrentUICulture = m_cultureInfo;
            }

            /// <summary>
            /// Resolves the code once and then returns the cached value. It starts from "en" and
            /// takes the native string only if it is non-empty, in lower case. For example, a
            /// native "DE" becomes "de", while a null pointer or an empty string leaves "en".
            /// </summary>
            public static string CultureCode
            {
                get
                {
                    if (String.IsNullOrEmpty(m_cultureCode))
                    {
                        m_cultureCode = "en";

                        IntPtr p = NativeMethods.GetWinDotNetUICultureCodeAlloc();
                        if (IntPtr.Zero != p)
                        {
                            // Copies the native UTF-16 string into a managed string before the
                            // buffer is freed on the next lines.
                            String sCode = Marshal.PtrToStringUni(p).ToString();
                            if (!String.IsNullOrEmpty(sCode))
                                m_cultureCode = sCode.ToLower();

                            // The buffer came from the native Alloc call, so it is released
                            // through the matching native Free after the string has been copied.
                            NativeMethods.Free(p);
                        }
                    }

                    return m_cultureCode;
                }
            }
        }

        public SFMFormMain()
        {
            // The resource resolver is registered under the selected culture before
            // InitializeComponent, because ApplyResources may ask for the satellite resources
            // assembly while the designer layout is built.
            using (new LocaleSelector())
            {
                System.AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += new ResolveEventHandler(ResourcesResolve);
                System.AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResourcesResolve);

                SetStyle(ControlStyles.SupportsTransparentBackColor, true);
                
                InitializeComponent();

                // Aligns the toolbar with the control's background here; the BackColorChanged
                // handler keeps them aligned afterwards.
                toolStrip1.BackColor = this.BackColor;
            }
        }

        /*
         *	CurrentDomain_AssemblyResolve()
         */
        static System.Reflection.Assembly CurrentDomain_AssemblyResolve(object sender, System.ResolveEventArgs args)
        {
            // Answers a resolve request when the requested name equals either the full name or the
            // simple name of the assembly that defines the type of SFMFactory.getSFMnet(), and
            // returns that assembly, which is already loaded.
            if (SFMFactory.getSFMnet().GetType().Assembly.GetName().FullName == args.Name
                || SFMFactory.getSFMnet().GetType().Assembly.GetName().Name == args.Name)
                return SFMFactory.getSFMnet().GetType().Assembly;

            // Returning null lets the runtime go on to other resolvers or fail the load in its
            // usual way.
            return null;
        }

        /*
         *	ResourcesResolve()
         */
        static System.Reflection.Assembly ResourcesResolve(object sender, System.ResolveEventArgs args)
        {
            // Compares names in lower case. Only requests that start with "<executing assembly
            // name>.resources" are handled here.
            string sname = args.Name.ToLower();
            string sresourcename = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToLower() + ".resources";

            if (sname.StartsWith(sresourcename))
            {
                // For "en" no file is looked up, so the neutral resources embedded in the main
                // assembly are used.
                string scultureCode = LocaleSelector.CultureCode;
                if (!String.Equals(scultureCode, "en") )
                {
                    // Builds the path <folder of this assembly>\<culture>\<name>.resources.dll.
                    // For example, culture "fr" gives ...\fr\sessionfilemgr.resources.dll for an
                    // assembly named SessionFileMgr.
                    String sloc = System.IO.Path.Combine(
                        System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location),
                        scultureCode + @"\" + sresourcename + ".dll");
                    // A missing satellite file falls through to null, so the lookup falls back to
                    // neutral resources.
                    if (System.IO.File.Exists(sloc))
                        return System.Reflection.Assembly.LoadFrom(sloc);
                }
            }

            return null;
        }

        #region ISessionFileMgr methods

        /// <summary>
        /// Works only on the first call. Views are created in a fixed order: recent list, then
        /// references, then flat. Each flag is tested by masking, so several views can be active at
        /// once. The last view created becomes the selected one, and the toolbar, filter bar and
        /// preview pane are hidden or built according to the remaining flags.
        /// </summary>
        public void Initialise(InitialiseFlags flags)
        {
            if (bInitialised)
                return;

            using (new LocaleSelector())
            {
                ISFMCustomViewNet sView = null;

                // This resolver stays registered until Uninitialise removes it.
                System.AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
                System.AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);

                // Create Recent documents view, if needed
                if ((int)InitialiseFlags.ShowRecentList == ((int)flags & (int)InitialiseFlags.ShowRecentList))
                {
                    sView = (ISFMCustomViewNet)new RecentList();
                    // The same object acts as a view and as the recent list that MIME, ODMA and
                    // preview lookups fall back on.
                    m_recent = (IRecentList)sView;
                    AddView(sView);
                }

                // Create Doc-Ref view, if needed
                if ((int)InitialiseFlags.ShowReferenceView == ((int)flags & (int)InitialiseFlags.ShowReferenceView))
                {
                    sView = new DocumentReferencesView();
                    AddView(sView);
                }

                // Create Flat-Doc view, if needed
                if ((int)InitialiseFlags.ShowFlatView == ((int)flags & (int)InitialiseFlags.ShowFlatView))
                {
                    sView = new DocumentFlatView();
                    AddView(sView);
                }

                // Select active primary view
                SelectView(sView.getName());

                if (!((int)InitialiseFlags.ShowToolBar == ((int)flags & (int)InitialiseFlags.ShowToolBar)))
                {
                    toolStrip1.Visible = false;
                }

                if (!((int)InitialiseFlags.ShowFilterBar == ((int)flags & (int)InitialiseFlags.ShowFilterBar)))
                {
                    toolStripLabel1.Visible = false;
                    toolStripTextBox1.Visible = false;
                }

                if ((int)InitialiseFlags.ShowPreview == ((int)flags & (int)InitialiseFlags.ShowPreview))
                {
                    m_preview = new PreviewPane();
                    m_preview.getControl().Dock = System.Windows.Forms.DockStyle.Fill;
                    // The preview control fills the right split panel. Without the preview flag
                    // the panel stays collapsed and its toggle button is hidden, and m_preview
                    // stays null.
                    splitContainer.Panel2.Controls.Add(m_preview.getControl());
                }
                else
                {
                    splitContainer.Panel2Collapsed = true;
                    tsbPreview.Visible = false;
                }

                // Set only after all setup has finished, so an exception earlier in the method
                // leaves the control uninitialised.
                bInitialised = true;
            }
        }

        /// <summary>
        /// Detaches all four resolve handlers, disposes every view's control and clears the lists.
        /// Removing a handler works here because a new delegate for the same static method compares
        /// equal. After this call, any method that enumerates the lists would find null, so this
        /// must be the last call on the instance.
        /// </summary>
        public void Uninitialise()
        {
            System.AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            System.AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            System.AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= new ResolveEventHandler(ResourcesResolve);
            System.AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(ResourcesResolve);

            // Cleanup memory (if needed)
            timerUpdate.Stop();
            timerUpdate.Dispose();
            foreach (ISFMCustomViewNet sViewitem in m_hViews)
            {
                splitContainer.Panel1.Controls.Remove(sViewitem.getControl());
                sViewitem.getControl().Dispose();
            }
            // The views have already been removed from the panel and disposed, so dropping the
            // list reference leaves no live view behind.
            m_hViews = null;
            m_aCommands = null;
            m_aEventHandlers = null;
            m_diprovider = null;
            m_lastReturned = null;
            m_hManagedDocuments = null;

            PWImages.Uninitialise();

            System.GC.Collect();
        }

        /// <summary>
        /// Returns a shallow copy of the list, so callers can enumerate it or change the copy
        /// without affecting the registered views.
        /// </summary>
        public System.Collections.IEnumerable ViewsList()
        {
            return (System.Collections.IEnumerable)m_hViews.Clone();
        }

        /// <summary>
        /// Ignores null. Every view's control fills the same left panel, so views sit stacked on
        /// top of each other, and BringToFront in view selection decides which one shows. Commands
        /// added earlier through AddCommand are not passed to a new view, so views must be added
        /// before commands if they are to receive them.
        /// </summary>
        public void AddView(ISFMCustomViewNet sView)
        {
            if (sView == null)
                return;

            m_hViews.Add(sView);
            sView.setParent(this);

            // add the panel to main content panel
            splitContainer.Panel1.Controls.Add(sView.getControl());
            sView.getControl().Dock = System.Windows.Forms.DockStyle.Fill;

            // desIgn the toolbar button for view
            ToolStripButton newItem = new ToolStripButton();
            // The button is placed on the right of the toolbar, beside the preview toggle.
            newItem.Alignment = ToolStripItemAlignment.Right;
            // CheckState is set to Unchecked a few lines below, so the button starts unchecked and
            // the view is marked active only by selection.
            newItem.Checked = true;
            newItem.CheckOnClick = true;
            newItem.CheckState = CheckState.Unchecked;
            newItem.DisplayStyle = ToolStripItemDisplayStyle.Image;
            newItem.Image = (Image)sView.getIcon();
            newItem.ImageTransparentColor = Color.Magenta;
            newItem.Size = new System.Drawing.Size(23, 22);
            newItem.ToolTipText = sView.getDisplayName();
            newItem.Click += new System.EventHandler(this.tsbView_Click);
            // The Tag links the button back to its view for click handling, SelectView and
            // Refresh.
            newItem.Tag = sView;

            // add the button on toolbar
            toolStrip1.Items.Add(newItem);
            m_ViewButtons.Add(newItem);

            sView.getControl().Dock = System.Windows.Forms.DockStyle.Fill;
        }

        /// <summary>
        /// Ignores null. Each command is also pushed to every view registered so far.
        /// </summary>
        public void AddCommand(ISFMCommand cmd)
        {
            if (cmd == null)
                return;

            m_aCommands.Add(cmd);

            // add the command to registered views
            foreach (ISFMCustomViewNet sView in m_hViews)
            {
                sView.addCommand(cmd);
            }
        }

        /// <summary>
        /// Returns a shallow copy of the command list.
        /// </summary>
        public System.Collections.IEnumerable CommandList()
        {
            return (System.Collections.IEnumerable)m_aCommands.Clone();
        }

        /// <summary>
        /// Ignores null, so the handler loops in ExecuteCommand never meet a null entry.
        /// </summary>
        public void AddEventHandler(ISFMCommandHandler evh)
        {
            if (evh == null)
                return;

            m_aEventHandlers.Add(evh);
        }

        /// <summary>
        /// Only stores the wrapped handle; Show uses it as the owner of the popup form.
        /// </summary>
        public void SetParent(IntPtr hWnd)
        {
            m_Parent = new HWNDWrapper(hWnd);
        }

        /// <summary>
        /// Returns false and keeps the current provider if one is already set. Only the first call
        /// takes effect.
        /// </summary>
        public bool SetDocInfoProvider(IDocumentsInfoProvider diprovider)
        {
            if (m_diprovider != null)
                return false;

            m_diprovider = diprovider;

            return true;
        }

        /// <summary>
        /// Serves a recent non-empty result from the cache. Otherwise it takes a snapshot of the
        /// managed Guids and asks the provider for their details. An empty table, a provider
        /// exception or a null reply each yield a new empty list, and that list is not cached. Null
        /// entries in the reply are dropped, so three Guids with one unknown can give two entries.
        /// </summary>
        public System.Collections.IEnumerable getDocumentsFiles()
        {
            if ((DateTime.Now.Ticks - m_lastReturnedTime) < 400)
            {
                if (m_lastReturned != null && m_lastReturned.Count > 0)
                    return  m_lastReturned;
            }

            Guid[] objarray = new Guid[m_hManagedDocuments.Keys.Count];
            m_hManagedDocuments.Keys.CopyTo(objarray, 0);
            ISFMDocInfo[] lreturn = null;
            try
            {
                // The provider is not called when no documents are managed.
                if (objarray.Length != 0)
                    m_diprovider.GetDocumentInfo(objarray, out lreturn);
            }
            catch (System.Exception e)
            {
                // The exception message is read and then discarded, so a provider failure ends up
                // as an empty result.
                string er = e.Message;
            }

            if (lreturn == null)
                return new System.Collections.ArrayList();

            m_lastReturned = new System.Collections.ArrayList();
            foreach (object obj in lreturn)
                if (obj != null)
                    m_lastReturned.Add(obj);
            // The time is recorded only after a successful fetch, so the cache window starts from
            // real data.
            m_lastReturnedTime = System.DateTime.Now.Ticks;
            return m_lastReturned;
        }

        /// <summary>
        /// Asks the provider for references of one document. An exception or a null reply gives an
        /// empty list, and otherwise the array is copied into a new list.
        /// </summary>
        public System.Collections.IEnumerable getDocumentReferences(Guid documentGuid)
        {
            System.Collections.Hashtable hReturn = new System.Collections.Hashtable();
            ISFMRefInfo[] lreturn = null;
            try
            {
                m_diprovider.GetDocumentReferences(documentGuid, out lreturn);
            }
            catch (System.Exception e)
            {
                string er = e.Message;
            }

            if (lreturn == null)
                return new System.Collections.ArrayList();

            return new System.Collections.ArrayList(lreturn);
        }

        /// <summary>
        /// Looks up the MIME type among the current documents first. If none matches, it asks the
        /// recent list, or returns "" when that list was not created.
        /// </summary>
        public string GetDocumentMIMEtype(ref Guid documentID)
        {
            foreach (ISFMDocInfo tmpDoc in this.getDocumentsFiles())
                if (tmpDoc.DocumentGuid == documentID)
                    return tmpDoc.DocumentMimeType;

            if (m_recent != null)
                return m_recent.getDocumentMIMEtype(documentID);
            else
                return "";
        }

        /// <summary>
        /// Returns "" when the Guid is not among the documents the provider currently reports.
        /// </summary>
        public string GetDocumentFileName(ref Guid documentID)
        {
            foreach (ISFMDocInfo tmpDoc in this.getDocumentsFiles())
                if (tmpDoc.DocumentGuid == documentID)
                    return tmpDoc.DocumentFileName;

            return "";
        }

        public void ExecuteCommand(ISFMCommand cmd, Guid documentID, CmdExecutionType execType)
        {
            if (cmd == null)
                return;

            // Guid.Empty as the reference makes the full overload take the plain Execute path.
            ExecuteCommand(cmd, documentID, Guid.Empty, 0, execType);
        }

        /// <summary>
        /// The handlers are asked in order, and the first answer other than CmdAllowed stops the
        /// loop. A veto counts as success only when it is CmdOverloadedOk. Every handler then hears
        /// the outcome. For example, if handler A allows and handler B answers CmdOverloadedOk, the
        /// command does not run and both A and B receive CommandEnded.
        /// </summary>
        public void ExecuteCommand(ISFMCommand cmd, Guid documentID, Guid referenceID, long refelmid, CmdExecutionType execType)
        {
            if (cmd == null)
                return;

            CmdHandleResult cmdRes = CmdHandleResult.CmdAllowed;
            foreach (ISFMCommandHandler handler in m_aEventHandlers)
            {
                cmdRes = handler.CommandWillStart(cmd.getCmdID(), documentID, execType);
                if (cmdRes != CmdHandleResult.CmdAllowed)
                    break;
            }

            bool bCmdRes = false;
            if (cmdRes == CmdHandleResult.CmdAllowed)
            {
                // A non-empty reference Guid requires cmd to be an ISFMReferenceCommand, because
                // of the cast on the next branch.
                if (referenceID == Guid.Empty)
                    bCmdRes = cmd.Execute(documentID);
                else
                    bCmdRes = ((ISFMReferenceCommand)cmd).ExecuteEx(documentID, referenceID, refelmid);
            }
            else
                bCmdRes = (cmdRes == CmdHandleResult.CmdOverloadedOk);

            foreach (ISFMCommandHandler handler in m_aEventHandlers)
            {
                if (bCmdRes)
                {
                    handler.CommandEnded(cmd.getCmdID(), documentID, execType);

                    if (cmd.IsChangingDMS())
                    {
                        // Stopping and then starting the timer pushes the refresh to one full
                        // interval after the last trigger, so several changes that arrive close
                        // together cause a single Refresh.
                        timerUpdate.Stop();
                        timerUpdate.Start();
                    }
                }
                else
                    handler.CommandFailed(cmd.getCmdID(), documentID, execType);
            }
        }

        /// <summary>
        /// Null is never enabled. Each disable flag blocks only commands that report the matching
        /// kind of change.
        /// </summary>
        public bool IsCmdEnabled(ISFMCommand cmd)
        {
            if (cmd == null)
                return false;
            if (bDMSChangeDisabled && cmd.IsChangingDMS())
                return false;
            if (bFileChangeDisabled && cmd.IsChangingLocalDocument())
                return false;

            return true;
        }

        public void DisableDMSChange()
        {
            bDMSChangeDisabled = true;
        }

        public void EnableDMSChange()
        {
            bDMSChangeDisabled = false;
        }

        public void DisableLocalDocumentChange()
        {
            bFileChangeDisabled = true;
        }

        public void EnableLocalDocumentChange()
        {
            bFileChangeDisabled = false;
        }

        /// <summary>
        /// Adds an empty category table for the Guid. Hashtable.Add throws on a key that is already
        /// present, and the catch swallows the exception, so an existing entry is left as it was.
        /// Restarting timerUpdate schedules a view refresh one interval later.
        /// </summary>
        public void AddManagedDocument(ref Guid documentId)
        {
            try
            {
                timerUpdate.Stop();
                m_hManagedDocuments.Add(documentId, new Hashtable());
                NativeMethods.GetCurrentSession2(out m_LastPwSession);
                timerUpdate.Start();
            }
            catch { }
        }

        /// <summary>
        /// Ignores null arguments. Creates the document entry if it is missing, then adds or
        /// overwrites one category mapping. Once a document has both "ACAD" and "ODMA" mappings, it
        /// is added to the recent list under its ODMA ID, and this happens again on every later
        /// call for that document.
        /// </summary>
        public void AddManagedDocument(ref Guid documentId, String sCategory, String sMappedID)
        {
            if (sCategory == null || sMappedID == null)
                return;

            try
            {
                if (!m_hManagedDocuments.Contains(documentId))
                    AddManagedDocument(ref documentId);
                if (!((Hashtable)m_hManagedDocuments[documentId]).Contains(sCategory))
                {
                    timerUpdate.Stop();
                    ((Hashtable)m_hManagedDocuments[documentId]).Add(sCategory, sMappedID);
                    timerUpdate.Start();
                }
                else
                    ((Hashtable)m_hManagedDocuments[documentId])[sCategory] = sMappedID;

                if (((Hashtable)m_hManagedDocuments[documentId]).Contains("ACAD") &&
                    ((Hashtable)m_hManagedDocuments[documentId]).Contains("ODMA"))
                {
                    m_recent.AddDocument(documentId, ((Hashtable)m_hManagedDocuments[documentId])["ODMA"] as String);
                }
            }
            catch { }
        }

        /// <summary>
        /// For a document that is not managed, only the "ODMA" category falls back to the recent
        /// list, and every other category returns "". A managed document without the category also
        /// returns "".
        /// </summary>
        public String GetMappedDocumentId(ref Guid documentId, String sCategory)
        {
            if (sCategory == null)
                return "";

            try
            {
                if (!m_hManagedDocuments.Contains(documentId))
                {
                    if (sCategory == "ODMA" && m_recent != null)
                        return m_recent.getDocumentODMAID(documentId);
                    else
                        return "";
                }
                if (!((Hashtable)m_hManagedDocuments[documentId]).Contains(sCategory))
                    return "";
            }
            catch
            {
                return "";
            }

            return ((Hashtable)m_hManagedDocuments[documentId])[sCategory].ToString();
        }
        
        
        /// <summary>
        /// Joins the category names, each followed by ";". For example, ACAD and ODMA give
        /// "ACAD;ODMA;" or "ODMA;ACAD;", because Hashtable keys have no fixed order. An unmanaged
        /// document gives "".
        /// </summary>
        public string getSupportedCategoriesIDs(Guid documentID)
        {
            if (!m_hManagedDocuments.Contains(documentID))
                return "";

            string sReturn = "";
            foreach (string key in (m_hManagedDocuments[documentID] as Hashtable).Keys)
            {
                sReturn += key;
                sReturn += ";";
            }
            return sReturn;
        }

        /// <summary>
        /// A linear reverse lookup over all documents. It returns the first Guid found in Hashtable
        /// order whose category maps to exactly sMappedID, or Guid.Empty when there is no match or
        /// an argument is null.
        /// </summary>
        public Guid GetDocumentId(String sCategory, String sMappedID)
        {
            if (sCategory == null || sMappedID == null)
                return System.Guid.Empty;

            foreach (Guid key in m_hManagedDocuments.Keys)
            {
                Hashtable table = m_hManagedDocuments[key] as Hashtable;
                if (table.Contains(sCategory) && table[sCategory].ToString() == sMappedID)
                    return key;
            }

            return System.Guid.Empty;
        }

        /// <summary>
        /// Removes the document if it is present, then schedules both a view refresh and a preview
        /// refresh.
        /// </summary>
        public void RemoveManagedDocument(ref Guid documentId)
        {
            try
            {
                timerUpdate.Stop();
                if (m_hManagedDocuments.Contains(documentId))
                    m_hManagedDocuments.Remove(documentId);
                timerUpdate.Start();
                timerRefreshPreview.Start();
            }
            catch { }
        }

        /// <summary>
        /// Removes one category from a managed document and leaves the document entry in place,
        /// even when no categories remain.
        /// </summary>
        public void RemoveManagedDocumentCategory(ref Guid documentId, String sCategory)
        {
            try
            {
                timerUpdate.Stop();
                if (m_hManagedDocuments.Contains(documentId))
                    if ((m_hManagedDocuments[documentId] as Hashtable).Contains(sCategory))
                        (m_hManagedDocuments[documentId] as Hashtable).Remove(sCategory);
                timerUpdate.Start();
                timerRefreshPreview.Start();
            }
            catch { }
        }

        /// <summary>
        /// Calls from other threads are posted to the UI thread with BeginInvoke, so they return
        /// before the refresh happens. On the UI thread, stopping timerUpdate cancels any refresh
        /// still pending. Only views whose button is checked are refreshed, and the preview timer
        /// is restarted so the preview follows.
        /// </summary>
        public void Refresh()
        {
            // Ensure execution in UI thread
            if (!this.InvokeRequired)
            {
                timerUpdate.Stop();
                timerRefreshPreview.Stop();
                foreach (ToolStripButton button in m_ViewButtons)
                {
                    if (button.Checked)
                        ((ISFMCustomViewNet)button.Tag).Refresh();
                }
                timerRefreshPreview.Start();

                base.Refresh();
            }
            else
            {
                this.BeginInvoke((MethodInvoker)delegate()
                {
                    Refresh();
                });
            }
        }

        /// <summary>
        /// Null is ignored; any other value replaces the control's Text.
        /// </summary>
        public void SetCaption(String sCaption)
        {
            if (sCaption == null)
                return;
            Text = sCaption;
        }

        /// <summary>
        /// Unchecks every button and then checks the clicked one, so the buttons act as a radio
        /// group even though each one toggles itself on click. The preview panel and its toggle
        /// follow the chosen view's support for previews, and the filter bar is shown only for
        /// views that support filters. The selection is then cleared.
        /// </summary>
        private void tsbView_Click(object sender, EventArgs e)
        {
            ToolStripButton button = sender as ToolStripButton;
            if (button != null)
            {
                foreach (ToolStripButton btn in m_ViewButtons)
                    btn.Checked = false;
                if (((ISFMCustomViewNet)button.Tag).supportsPreview())
                {
                    splitContainer.Panel2Collapsed = !tsbPreview.Checked;
                    tsbPreview.Visible = true;
                    if (tsbPreview.Checked && m_LastDocSelected != null && m_preview != null)
                    {
                        m_preview.SetSelectedDocument(m_LastDocSelected);
                        m_preview.Refresh();
                    }
                }
                else
                {
                    splitContainer.Panel2Collapsed = true;
                    tsbPreview.Visible = false;
                }
                ((ISFMCustomViewNet)button.Tag).getControl().BringToFront();
                ((ISFMCustomViewNet)button.Tag).Refresh();

                this.toolStripLabel1.Visible =
                this.toolStripTextBox1.Visible = ((ISFMCustomViewNet)button.Tag).IsFiltersSupported();

                button.Checked = true;

                // Passing null clears the remembered document, and when the preview panel is open
                // the next preview tick shows no document.
                documentSelectedInView(null);
            }
        }

        private void tsbRefresh_Click(object sender, EventArgs e)
        {
            this.Refresh();
        }

        private void timerUpdate_Tick(object sender, EventArgs e)
        {
            this.Refresh();
        }

        /// <summary>
        /// Does the same view switch as a button click, but by exact name and without changing the
        /// filter bar. An unknown or null name changes nothing. If several views share a name, each
        /// is activated in turn and the last one ends up on top.
        /// </summary>
        public void SelectView(String sViewName)
        {
            if (sViewName == null)
                return;

            foreach (ISFMCustomViewNet view in m_hViews)
            {
                if (view.getName() == sViewName)
                {
                    foreach (ToolStripButton btn in m_ViewButtons)
                    {
                        if (view == btn.Tag)
                            btn.Checked = true;
                        else
                            btn.Checked = false;
                    }
                    if (view.supportsPreview())
                    {
                        splitContainer.Panel2Collapsed = !tsbPreview.Checked;
                        tsbPreview.Visible = true;
                        if (tsbPreview.Checked && m_LastDocSelected != null && m_preview != null)
                        {
                            m_preview.SetSelectedDocument(m_LastDocSelected);
                            m_preview.Refresh();
                        }
                    }
                    else
                    {
                        splitContainer.Panel2Collapsed = true;
                        tsbPreview.Visible = false;
                    }
                    view.getControl().BringToFront();
                    view.Refresh();
                    documentSelectedInView(null);
                }
            }
        }

        /// <summary>
        /// Every view receives the request, including views that are not shown.
        /// </summary>
        public void SelectDocument(ref Guid documentID)
        {
            foreach (ISFMCustomViewNet view in m_hViews)
                view.selectDocument(documentID);
        }


        public bool IsVisible()
        {
            return this.Visible;
        }

        /// <summary>
        /// The popup form is created on the first call and reused after that. It is shown owned by
        /// the SetParent window when one is set. The new modifier hides Control.Show for calls made
        /// through this type.
        /// </summary>
        public new void Show()
        {
            if (sfmForm == null)
                sfmForm = new SFMForm(this);
            if (m_Parent != null)
                sfmForm.Show(m_Parent);
            else
                sfmForm.Show();
        }

        /// <summary>
        /// The explicit interface member hides the control itself, not the popup form that Show
        /// created.
        /// </summary>
        void ISessionFileMgr.Hide()
        {
            this.Hide();
        }

        /// <summary>
        /// Maps the eight standard commands to image indexes 0 to 7, in the key order set in
        /// InitializeComponent. Index 8 has no command here, and any other id returns null.
        /// </summary>
        public Image getCommandIcon(StdCommandsIds id)
        {
            switch (id)
            {
                case StdCommandsIds.Checkin:
                    return imageListStdIcons.Images[0];
                case StdCommandsIds.CheckOut:
                    return imageListStdIcons.Images[1];
                case StdCommandsIds.ShowProperties:
                    return imageListStdIcons.Images[2];
                case StdCommandsIds.AddComment:
                    return imageListStdIcons.Images[3];
                case StdCommandsIds.ShowHistory:
                    return imageListStdIcons.Images[4];
                case StdCommandsIds.Open:
                    return imageListStdIcons.Images[5];
                case StdCommandsIds.OpenReadonly:
                    return imageListStdIcons.Images[6];
                case StdCommandsIds.UpdateServerCopy:
                    return imageListStdIcons.Images[7];
            }
            return null;
        }

        /// <summary>
        /// Each call restarts the 200 ms preview timer, so rapid selection changes cause only one
        /// preview update. For example, five selections 50 ms apart refresh the preview once, 200
        /// ms after the last one. A collapsed preview panel gets no update.
        /// </summary>
        public void documentSelectedInView(ISFMDocInfo docinfo)
        {
            m_LastDocSelected = docinfo;
          
            timerRefreshPreview.Stop();
            if (!splitContainer.Panel2Collapsed)
                timerRefreshPreview.Start();
        }

        public string GetName()
        {
            return LocalizedStrings.SFMName;
        }
        #endregion

        private void SFMFormMain_KeyDown(object sender, KeyEventArgs e)
        {
            // F5 gives the same coalesced refresh as the toolbar and the update timer.
            if (e.KeyCode == Keys.F5)
            {
                this.Refresh();
            }
        } 
        
        private void toolStripTextBox1_KeyDown(object sender, KeyEventArgs e)
        {
            // Pressing Enter stores the typed filter text in the sorted drop-down. The Contains
            // check means each text is stored at most once.
            if (e.KeyCode == Keys.Return &&
                !toolStripTextBox1.Items.Contains(toolStripTextBox1.Text))
                toolStripTextBox1.Items.Add(toolStripTextBox1.Text);
        }
        
        /// <summary>
        /// Runs the same Enter handling as the KeyDown handler, and the shared Contains check
        /// prevents a second copy of the text.
        /// </summary>
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if (keyData == Keys.Return &&
                !toolStripTextBox1.Items.Contains(toolStripTextBox1.Text))
                toolStripTextBox1.Items.Add(toolStripTextBox1.Text);
            return base.ProcessDialogKey(keyData);
        }

        private void SFMFormMain_BackColorChanged(object sender, EventArgs e)
        {
            toolStrip1.BackColor = this.BackColor;
        }

        /// <summary> 
        /// This function resizes the image and keeps the aspect ratio 
        /// </summary> 
        private static System.Drawing.Image ResizeImage(System.Drawing.Bitmap imgPhoto, int Width, int Height)
        {
            int sourceWidth = imgPhoto.Width;
            int sourceHeight = imgPhoto.Height;
            int sourceX = 0;
            int sourceY = 0;
            int destX = 0;
            int destY = 0;
            float nPercent = 0;
            float nPercentW = 0;
            float nPercentH = 0;

            // Example: a 200x100 source into 100x100 gives nPercentW = 0.5 and nPercentH = 1, so
            // the else branch takes 0.5 and destY = (100 - 50) / 2 = 25. The image is drawn as
            // 100x50 at (0, 25).
            nPercentW = ((float)Width / (float)sourceWidth);
            nPercentH = ((float)Height / (float)sourceHeight);
            if (nPercentH < nPercentW)
            {
                nPercent = nPercentH;
                // Convert.ToInt16 rounds the float and throws OverflowException above 32767, which
                // limits how large the centering offset can be.
                destX = System.Convert.ToInt16((Width -
                              (sourceWidth * nPercent)) / 2);
            }
            else
            {
                nPercent = nPercentW;
                destY = System.Convert.ToInt16((Height -
                              (sourceHeight * nPercent)) / 2);
            }

            int destWidth = (int)(sourceWidth * nPercent);
            int destHeight = (int)(sourceHeight * nPercent);

            // The 24-bit RGB format has no alpha, so any transparency in the source is flattened
            // onto the fill colour.
            System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(Width, Height,
                              System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            bmp.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution);

            System.Drawing.Graphics grPhoto = System.Drawing.Graphics.FromImage(bmp);
            grPhoto.Clear(imgPhoto.GetPixel(0, 0));
            grPhoto.InterpolationMode =
                    System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;

            grPhoto.DrawImage(imgPhoto,
                new System.Drawing.Rectangle(destX, destY, destWidth, destHeight),
                new System.Drawing.Rectangle(sourceX, sourceY, sourceWidth, sourceHeight),
                System.Drawing.GraphicsUnit.Pixel);

            grPhoto.Dispose();
            return bmp;
        }

        /// <summary>
        /// Returns null for a file that does not exist. Otherwise it tries three sources in order:
        /// the shell thumbnail extractor, then the preview providers in registration order, then,
        /// if bAllowIcon is set, the large shell icon. Only the provider path resizes the image to
        /// desiredSize.
        /// </summary>
        public System.Drawing.Image getPreview(String sFilename, bool bAllowIcon, Size desiredSize)
        {
            if (!System.IO.File.Exists(sFilename))
                return null;

            System.Drawing.Image imgPreview = null;

            try
            {
                // The shared extractor's size is set immediately before the call that uses it.
                s_ThumbExtractor.DesiredSize = desiredSize;
                System.Drawing.Bitmap bitmap = s_ThumbExtractor.GetThumbNail(sFilename);
                if (bitmap != null)
                    imgPreview = bitmap.Clone() as System.Drawing.Image;
            }
            catch { }

            if (imgPreview == null)
            {
                foreach (IPreviewProvider provider in m_aPreviewProviders)
                {
                    if (provider.IsSupportedDocument(sFilename))
                    {
                        IntPtr preview = IntPtr.Zero;
                        IntPtr palette = IntPtr.Zero;
                        // The first provider that supports the file and returns a bitmap ends the
                        // search. A provider that supports the file but returns false lets the
                        // loop go on to the next one.
                        if (provider.getPreviewBitmap(sFilename, out preview, out palette))
                        {
                            System.Drawing.Bitmap preview_img = null;
                            if (IntPtr.Zero != palette)
                                preview_img = System.Drawing.Image.FromHbitmap(preview, palette);
                            else
                                preview_img = System.Drawing.Image.FromHbitmap(preview);
                            
                            imgPreview = ResizeImage(preview_img, desiredSize.Width, desiredSize.Height);
                            preview_img.Dispose();
                            return imgPreview;
                        }    
                    }
                }
            }

            if (bAllowIcon && imgPreview == null)
            {
                // The shell icon is converted at its own size and is not fitted to desiredSize.
                System.Drawing.Icon shellIcon = ShellIcon.GetLargeIcon(sFilename);
                if (shellIcon != null)
                {
                    imgPreview = shellIcon.ToBitmap();
                    shellIcon.Dispose();
                }
            }
            return imgPreview;
        }

        /// <summary>
        /// Returns whatever SetApplicationID last stored, or "" if it was never called.
        /// </summary>
        public string AppllicationID
        {
            get { return m_sAppID; }
        }

        public void SetApplicationID(string sAppID)
        {
            m_sAppID = sAppID;
        }

        public void AddPreviewProvider(SessionFileMgr.IPreviewProvider prevProvider)
        {
            m_aPreviewProviders.Add(prevProvider);
        }

        /// <summary>
        /// Forwards the request to the recent list created by Initialise.
        /// </summary>
        public void UpdateDocumentPreview(System.Guid documentID)
        {
            m_recent.UpdateDocumentPreview(documentID);
        }

        /// <summary>
        /// Each edit of the filter text is pushed to every view that supports filters, whether or
        /// not it is the active view. Each push also restarts timerUpdate, so the views refresh one
        /// interval after typing stops.
        /// </summary>
        private void toolStripTextBox1_TextChanged(object sender, EventArgs e)
        {
            foreach (ISFMCustomViewNet view in m_hViews)
                if (view.IsFiltersSupported())
                {
                    timerUpdate.Stop();
                    view.setFilter(toolStripTextBox1.Text);
                    timerUpdate.Start();
                }
        }

        /// <summary>
        /// With CheckOnClick, Checked already holds the new state when this runs, so the panel
        /// opens exactly when the button is checked. When it opens, the preview immediately shows
        /// the last selected document.
        /// </summary>
        private void tsbPreview_Click(object sender, EventArgs e)
        {
            splitContainer.Panel2Collapsed = !tsbPreview.Checked;
            if (!splitContainer.Panel2Collapsed && m_preview != null)
            {
                m_preview.SetSelectedDocument(m_LastDocSelected);
                m_preview.Refresh();
            }
        }

        /// <summary>
        /// Stops itself first, so each Start produces exactly one preview refresh.
        /// </summary>
        private void timerRefreshPreview_Tick(object sender, EventArgs e)
        {
            timerRefreshPreview.Stop();
            if (!splitContainer.Panel2Collapsed && m_preview != null)
            {
                m_preview.SetSelectedDocument(m_LastDocSelected);
                m_preview.Refresh();
            }
        }

        protected override void Dispose(bool disposing)
        {
            // components owns both timers and the image list, so disposing it releases them.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Designer-built layout. ApplyResources takes text and layout from the resources for the
        /// current UI culture, which is why the constructor calls this inside a LocaleSelector
        /// block. The update timer runs at 1000 ms and the preview timer at 200 ms.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SFMFormMain));
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.toolStripLabel1 = new System.Windows.Forms.ToolStripLabel();
            this.toolStripTextBox1 = new System.Windows.Forms.ToolStripComboBox();
            this.tsbPreview = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.timerUpdate = new System.Windows.Forms.Timer(this.components);
            this.imageListStdIcons = new System.Windows.Forms.ImageList(this.components);
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.timerRefreshPreview = new System.Windows.Forms.Timer(this.components);
            this.toolStrip1.SuspendLayout();
            this.splitContainer.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolStrip1
            // 
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripLabel1,
            this.toolStripTextBox1,
            this.tsbPreview,
            this.toolStripSeparator2});
            resources.ApplyResources(this.toolStrip1, "toolStrip1");
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            // 
            // toolStripLabel1
            // 
            this.toolStripLabel1.Name = "toolStripLabel1";
            resources.ApplyResources(this.toolStripLabel1, "toolStripLabel1");
            // 
            // toolStripTextBox1
            // 
            this.toolStripTextBox1.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.toolStripTextBox1.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems;
            this.toolStripTextBox1.DropDownWidth = 200;
            resources.ApplyResources(this.toolStripTextBox1, "toolStripTextBox1");
            this.toolStripTextBox1.Name = "toolStripTextBox1";
            this.toolStripTextBox1.Sorted = true;
            this.toolStripTextBox1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.toolStripTextBox1_KeyDown);
            this.toolStripTextBox1.TextChanged += new System.EventHandler(this.toolStripTextBox1_TextChanged);
            // 
            // tsbPreview
            // 
            this.tsbPreview.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.tsbPreview.Checked = true;
            this.tsbPreview.CheckOnClick = true;
            this.tsbPreview.CheckState = System.Windows.Forms.CheckState.Checked;
            this.tsbPreview.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.tsbPreview, "tsbPreview");
            this.tsbPreview.Name = "tsbPreview";
            this.tsbPreview.Click += new System.EventHandler(this.tsbPreview_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
            // 
            // timerUpdate
            // 
            this.timerUpdate.Interval = 1000;
            this.timerUpdate.Tick += new System.EventHandler(this.timerUpdate_Tick);
            // 
            // imageListStdIcons
            // 
            this.imageListStdIcons.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageListStdIcons.ImageStream")));
            this.imageListStdIcons.TransparentColor = System.Drawing.Color.Transparent;
            this.imageListStdIcons.Images.SetKeyName(0, "data_into.png");
            this.imageListStdIcons.Images.SetKeyName(1, "data_out.png");
            this.imageListStdIcons.Images.SetKeyName(2, "Preferences.ico");
            this.imageListStdIcons.Images.SetKeyName(3, "Info.ico");
            this.imageListStdIcons.Images.SetKeyName(4, "History.ico");
            this.imageListStdIcons.Images.SetKeyName(5, "Open.ico");
            this.imageListStdIcons.Images.SetKeyName(6, "view.png");
            this.imageListStdIcons.Images.SetKeyName(7, "data_disk.png");
            this.imageListStdIcons.Images.SetKeyName(8, "Remove.ico");
            // 
            // splitContainer
            // 
            resources.ApplyResources(this.splitContainer, "splitContainer");
            this.splitContainer.Name = "splitContainer";
            // 
            // timerRefreshPreview
            // 
            this.timerRefreshPreview.Interval = 200;
            this.timerRefreshPreview.Tick += new System.EventHandler(this.timerRefreshPreview_Tick);
            // 
            // SFMFormMain
            // 
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.splitContainer);
            this.Controls.Add(this.toolStrip1);
            this.Name = "SFMFormMain";
            this.BackColorChanged += new System.EventHandler(this.SFMFormMain_BackColorChanged);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.SFMFormMain_KeyDown);
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.splitContainer.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
