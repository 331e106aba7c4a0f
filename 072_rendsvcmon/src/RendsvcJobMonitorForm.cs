/*
 * Shows the jobs of a rendering service in a window and lets the user stop, pause or resume them.
 * A static session dictionary, filled by AddSession and RemoveSession, feeds a combo box. Start
 * runs one form instance on its own background UI thread. Once loaded, the form starts a poll
 * thread that switches to the selected session and queries server status. It then re-queries every
 * five seconds, or at once when the selection changes. Cross-thread updates go through the *Async
 * methods, which re-post themselves with BeginInvoke. Each job action runs on a worker thread
 * beside a progress form with its own message loop, while the click handler blocks on Join.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using rendsvccli2;

namespace rendsvcmon
{
/// <summary>
/// At most one instance is alive at a time, held in s_form. The static members below decide when it
/// is created and closed, and they can be called from any thread.
/// </summary>
public class RendsvcJobMonitorForm : Form
{
    // State on the RJM application.

    private static Dictionary<IntPtr, SessionItem> s_sessions =
        new Dictionary<IntPtr, SessionItem>();

    /// <summary>
    /// One registered session. The combo box displays items through ToString, and because the combo
    /// box is Sorted, entries are ordered by DatasourceName.
    /// </summary>
    private class SessionItem
    {
        public IntPtr SessionPtr;
        /// <summary>
        /// Taken from aaApi.GetActiveDatasourceName at the moment AddSession runs, so it names
        /// whatever datasource is active then.
        /// </summary>
        public string DatasourceName;

        public override string ToString() { return this.DatasourceName; }
    }
    
    /// <summary>
    /// Poll thread started at the end of Load and ended in FormClosing by setting m_closingEvent
    /// and joining.
    /// </summary>
    private Thread m_listViewUpdateThread;

    /// <summary>
    /// Undefined is the default value of m_currentServiceStatus. Because of it, the first
    /// SetCurrentServiceStatus(Unknown) call in Load counts as a change and sets the title.
    /// </summary>
    private enum ServiceStatus
    {
        Undefined = 0,
        Unknown,
        Running,
        NotRunning,
        Pausing,
        Paused,
        Error
    }
    
    /// <summary>
    /// Written by the poll thread and by selection changes. ActiveJobsListView_MouseClick offers
    /// the context menu only while this is Running.
    /// </summary>
    private ServiceStatus m_currentServiceStatus;
    private DateTime m_currentServiceStatusSetTime = DateTime.MinValue;

    /// <summary>
    /// True while PopulateDataSourceComboBoxAsync rebuilds the combo box. SelectedIndexChanged then
    /// still updates m_selectedSessionPtr but skips the placeholder row and the requery.
    /// </summary>
    private bool m_populatingDataSourceList = false;
    /// <summary>
    /// Session the poll thread switches to before each query. It starts as the current session from
    /// Start and becomes IntPtr.Zero when the combo box has no selection.
    /// </summary>
    private IntPtr m_selectedSessionPtr = IntPtr.Zero;
    
    /// <summary>
    /// Captured once on the calling thread in Start. Either this or m_isCallerAuthorized being true
    /// is enough to get the job context menu.
    /// </summary>
    private bool m_isImsAuthenticated;
    /// <summary>
    /// Recomputed from the Authorized bit after every successful status query. It keeps its
    /// previous value when a query fails.
    /// </summary>
    private bool m_isCallerAuthorized;

    /// <summary>
    /// Carries values read on Start's calling thread into the form thread, where the constructor
    /// consumes them.
    /// </summary>
    private class StartFormParams
    {
        public IntPtr CurrentSessionPtr;
        public bool IsImsAuthenticated;
    }

    /// <summary>
    /// Does nothing if a form is already running or no session has been registered, so AddSession
    /// must be called first. It reads the current session and login mode on the caller's thread and
    /// hands them to a new background thread. That thread creates the form and runs its message
    /// loop.
    /// </summary>
    public static void Start()
    {
        if (null != s_form)
        {
            return;
        }
        
        if (s_sessions.Count < 1)
        {
            return;
        }

        StartFormParams sfp = new StartFormParams();
        // Becomes the initial m_selectedSessionPtr, so this session is preselected if it is in
        // s_sessions.
        sfp.CurrentSessionPtr = aaApi.GetCurrentSession();

        aaApi.LoginAuthMode authMode = aaApi.GetCurrentLoginAuthenticationMode();
        sfp.IsImsAuthenticated = aaApi.LoginAuthMode.aaAuthModeIMS == authMode;
        
        s_appThread = new Thread(AppFormThreadProc);
        s_appThread.Name = "RJMApp";
        // As a background thread, it does not keep the process alive if Stop is never called.
        s_appThread.IsBackground = true;
        s_appThread.Start(sfp);
    }

    /// <summary>
    /// Has no effect unless the app thread is alive. It posts a close to the form and waits for the
    /// thread to finish, which happens once Application.Run returns and s_form is reset to null.
    /// </summary>
    public static void Stop()
    {
        if (null != s_appThread && s_appThread.IsAlive)
        {
            if (null != s_form)
            {
                s_form.CloseFormAsync();
            }
            s_appThread.Join();
            s_appThread = null;
        }
    }

    /// <summary>
    /// Ignores IntPtr.Zero and pointers already registered, so repeated calls for one session add
    /// it once. When a form is open, it queues a rebuild of the combo box on the form thread.
    /// </summary>
    public static void AddSession(IntPtr sessionPtr)
    {
        if (IntPtr.Zero == sessionPtr)
        {
            return;
        }

        // The form thread enumerates s_sessions under this same lock while rebuilding the combo
        // box.
        lock (s_sessions)
        {
            if (s_sessions.ContainsKey(sessionPtr))
            {
                return;
            }

            SessionItem si = new SessionItem();
            si.SessionPtr = sessionPtr;
            si.DatasourceName = aaApi.GetActiveDatasourceName();
            s_sessions.Add(sessionPtr, si);
        }

        if (null != s_form)
        {
            s_form.PopulateDataSourceComboBoxAsync();
        }
    }

    /// <summary>
    /// Removing an unknown pointer still triggers the refresh below. Removing the last session
    /// closes the form; otherwise the combo box is rebuilt. If the removed session was selected,
    /// the rebuild falls back to the first remaining item.
    /// </summary>
    public static void RemoveSession(IntPtr sessionPtr)
    {
        if (IntPtr.Zero == sessionPtr)
        {
            return;
        }

        lock (s_sessions)
        {
            if (s_sessions.ContainsKey(sessionPtr))
            {
                s_sessions.Remove(sessionPtr);
            }
        }

        if (null != s_form)
        {
            if (s_sessions.Count > 0)
            {
                s_form.PopulateDataSourceComboBoxAsync();
            }
            else
            {
                // With no sessions left, a later Start also returns early, so the window reappears
                // only after a new AddSession followed by Start.
                s_form.CloseFormAsync();
            }
        }
    }

    /// <summary>
    /// The form is constructed on this thread, so its handle and controls belong to it.
    /// Application.Run blocks until the form closes, and clearing s_form afterwards lets Start
    /// create a new one.
    /// </summary>
    private static void AppFormThreadProc(object context)
    {
        s_form = new RendsvcJobMonitorForm((StartFormParams) context);
        Application.Run(s_form);
        s_form = null;
    }

    // Form management.

    private static Thread s_appThread = null;
    /// <summary>
    /// The single live form, or null when no app thread is running a form.
    /// </summary>
    private static RendsvcJobMonitorForm s_form = null;

    // Form and controls.

    private ManualResetEventSlim m_closingEvent = new ManualResetEventSlim();
    /// <summary>
    /// Set on a user-driven selection change to wake the poll thread before its five-second
    /// timeout. m_closingEvent, set in FormClosing, ends the poll loop instead.
    /// </summary>
    private ManualResetEventSlim m_requeryEvent = new ManualResetEventSlim();

    /// <summary>
    /// Owns JobContextMenuStrip and is disposed in Dispose.
    /// </summary>
    private System.ComponentModel.IContainer components = null;
    private ListView ActiveJobsListView;
    private ColumnHeader JobID;
    private ColumnHeader JobName;
    private ColumnHeader PWDataSource;
    private ColumnHeader User;
    private ColumnHeader StartTime;
    private ColumnHeader Duration;
    private ColumnHeader NumDocs;
    private ColumnHeader NumDocsInProgress;
    private ColumnHeader NumDocsSuccess;
    private ColumnHeader NumDocsFailure;
    private ComboBox DataSourceComboBox;
    private ContextMenuStrip JobContextMenuStrip;
    private ToolStripMenuItem StopJobMenuItem;
    private ColumnHeader Status;
    private ToolStripMenuItem PauseJobMenuItem;
    private ToolStripMenuItem ResumeJobMenuItem;

    /// <summary>
    /// Runs on the app thread. The field assignments come before populating the combo box, so the
    /// session from Start is reselected during the first rebuild. Because the handle does not exist
    /// yet, InvokeRequired is false and that rebuild runs directly rather than being posted.
    /// </summary>
    private RendsvcJobMonitorForm(StartFormParams startFormParams)
    {
        this.m_selectedSessionPtr = startFormParams.CurrentSessionPtr;
        this.m_isImsAuthenticated = startFormParams.IsImsAuthenticated;

        // Must come before the icon and combo box steps, which use the controls it creates.
        this.InitializeComponent();

        Assembly asm = Assembly.GetExecutingAssembly();
        System.IO.Stream iconStrm = asm.GetManifestResourceStream("rendsvcmon.rendsvc.ico");
        this.Icon = new Icon(iconStrm);

        this.PopulateDataSourceComboBoxAsync();
    }

    /// <summary>
    /// Column order here fixes the subitem indexes: 0 JobID, 1 JobName, 2 Status, then data source,
    /// user, start time, duration and the four document counts. The row arrays in
    /// PopulateListViewAsync and SetWorkingStatus follow this order, and the job actions read
    /// SubItems[0] and [1]. Status is the only column whose header text and width come solely from
    /// resources.
    /// </summary>
    private void InitializeComponent()
    {
        this.components = new System.ComponentModel.Container();
        System.ComponentModel.ComponentResourceManager resources =
            new System.ComponentModel.ComponentResourceManager(typeof(RendsvcJobMonitorForm));
        this.ActiveJobsListView = new ListView();
        this.JobID = new ColumnHeader();
        this.JobName = new ColumnHeader();
        this.Status = new ColumnHeader();
        this.PWDataSource = new ColumnHeader();
        this.User = new ColumnHeader();
        this.StartTime = new ColumnHeader();
        this.Duration = new ColumnHeader();
        this.NumDocs = new ColumnHeader();
        this.NumDocsInProgress = new ColumnHeader();
        this.NumDocsSuccess = new ColumnHeader();
        this.NumDocsFailure = new ColumnHeader();
        this.DataSourceComboBox = new ComboBox();
        this.JobContextMenuStrip = new ContextMenuStrip(this.components);
        this.StopJobMenuItem = new ToolStripMenuItem();
        this.PauseJobMenuItem = new ToolStripMenuItem();
        this.ResumeJobMenuItem = new ToolStripMenuItem();
        this.JobContextMenuStrip.SuspendLayout();
        this.SuspendLayout();

        // ActiveJobsListView

        resources.ApplyResources(this.ActiveJobsListView, "ActiveJobsListView");
        this.ActiveJobsListView.Columns.AddRange(new ColumnHeader[] {
            this.JobID, this.JobName, this.Status, this.PWDataSource, this.User,
            this.StartTime, this.Duration, this.NumDocs, this.NumDocsInProgress,
            this.NumDocsSuccess, this.NumDocsFailure });
        this.ActiveJobsListView.FullRowSelect = true;
        this.ActiveJobsListView.HeaderStyle = ColumnHeaderStyle.Nonclickable;
        this.ActiveJobsListView.MultiSelect = false;
        this.ActiveJobsListView.Name = "ActiveJobsListView";
        this.ActiveJobsListView.ShowGroups = false;
        this.ActiveJobsListView.UseCompatibleStateImageBehavior = false;
        this.ActiveJobsListView.View = View.Details;
        this.ActiveJobsListView.MouseClick += new MouseEventHandler(this.ActiveJobsListView_MouseClick);

        // Columns

        resources.ApplyResources(this.JobID, "JobID");
        resources.ApplyResources(this.JobName, "JobName");
        resources.ApplyResources(this.Status, "Status");
        resources.ApplyResources(this.PWDataSource, "PWDataSource");
        resources.ApplyResources(this.User, "User");
        resources.ApplyResources(this.StartTime, "StartTime");
        resources.ApplyResources(this.Duration, "Duration");
        resources.ApplyResources(this.NumDocs, "NumDocs");
        resources.ApplyResources(this.NumDocsInProgress, "NumDocsInProgress");
        resources.ApplyResources(this.NumDocsSuccess, "NumDocsSuccess");
        resources.ApplyResources(this.NumDocsFailure, "NumDocsFailure");

        // DataSourceComboBox

        this.DataSourceComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
        this.DataSourceComboBox.FormattingEnabled = true;
        resources.ApplyResources(this.DataSourceComboBox, "DataSourceComboBox");
        this.DataSourceComboBox.Name = "DataSourceComboBox";
        this.DataSourceComboBox.Sorted = true;
        this.DataSourceComboBox.SelectedIndexChanged += new EventHandler(this.DataSourceComboBox_SelectedIndexChanged);

        // JobContextMenuStrip

        this.JobContextMenuStrip.Items.AddRange(new ToolStripItem[] {
            this.StopJobMenuItem, this.PauseJobMenuItem, this.ResumeJobMenuItem });
        this.JobContextMenuStrip.Name = "JobContextMenuStrip";
        resources.ApplyResources(this.JobContextMenuStrip, "JobContextMenuStrip");

        this.StopJobMenuItem.Name = "StopJobMenuItem";
        resources.ApplyResources(this.StopJobMenuItem, "StopJobMenuItem");

        this.PauseJobMenuItem.Name = "PauseJobMenuItem";
        resources.ApplyResources(this.PauseJobMenuItem, "PauseJobMenuItem");

        this.ResumeJobMenuItem.Name = "ResumeJobMenuItem";
        resources.ApplyResources(this.ResumeJobMenuItem, "ResumeJobMenuItem");

        // RendsvcJobMonitorForm

        this.AutoScaleMode = AutoScaleMode.Inherit;
        resources.ApplyResources(this, "$this");
        this.Controls.Add(this.DataSourceComboBox);
        this.Controls.Add(this.ActiveJobsListView);
        this.Name = "RendsvcJobMonitorForm";
        this.FormClosing += new FormClosingEventHandler(this.RendsvcJobMonitorForm_FormClosing);
        this.Load += new EventHandler(this.RendsvcJobMonitorForm_Load);
        this.Resize += new EventHandler(this.RendsvcJobMonitorForm_Resize);
        this.JobContextMenuStrip.ResumeLayout(false);
        this.ResumeLayout(false);
    }

    /// <summary>
    /// Restores the saved location and size, sets localized texts and menu handlers, and applies
    /// saved column widths. It then shows the placeholder row and starts the poll thread last, so
    /// every control is ready before the first query result is posted.
    /// </summary>
    private void RendsvcJobMonitorForm_Load(object sender, EventArgs e)
    {
        Point loc = new Point(Config.Ref.LX, Config.Ref.LY);
        // Both coordinates must be strictly positive. For example, a saved LX of 0 or a negative
        // LX keeps the default position.
        if (loc.X > 0 && loc.Y > 0)
        {
            this.Location = loc;
        }

        Size sz = new Size(Config.Ref.SW, Config.Ref.SH);
        // Both dimensions must exceed the minimum. A saved 500x300 with a minimum of 400x300 fails
        // on height, so the default size is kept.
        if (sz.Width > this.MinimumSize.Width && sz.Height > this.MinimumSize.Height)
        {
            this.Size = sz;
        }

        this.StopJobMenuItem.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_dlg_StopJob);
        // Handlers are attached here rather than in InitializeComponent. Load runs once per form,
        // so each handler is attached once.
        this.StopJobMenuItem.Click += new EventHandler(this.StopJob_Click);

        this.PauseJobMenuItem.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_dlg_PauseJob);
        this.PauseJobMenuItem.Click += new EventHandler(this.PauseJob_Click);

        this.ResumeJobMenuItem.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_dlg_ResumeJob);
        this.ResumeJobMenuItem.Click += new EventHandler(this.ResumeJob_Click);

        this.JobID.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_JobID);
        this.JobName.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_JobName);
        this.PWDataSource.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_PWDataSource);
        this.User.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_User);
        this.StartTime.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_StartTime);
        this.Duration.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_Duration);
        this.NumDocs.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_NumDocs);
        this.NumDocsInProgress.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_NumDocsInProgress);
        this.NumDocsSuccess.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_NumDocsSuccess);
        this.NumDocsFailure.Text = (string) rendsvccli.GetResourceString(
            rendsvccli.ResourceID.rid_tbl_NumDocsFailure);

        // The Status column is not included here, so its width always comes from resources.
        this.SetMruColumnWidth(this.JobID, Config.Ref.CW01);
        this.SetMruColumnWidth(this.JobName, Config.Ref.CW02);
        this.SetMruColumnWidth(this.PWDataSource, Config.Ref.CW03);
        this.SetMruColumnWidth(this.User, Config.Ref.CW04);
        this.SetMruColumnWidth(this.StartTime, Config.Ref.CW05);
        this.SetMruColumnWidth(this.Duration, Config.Ref.CW06);
        this.SetMruColumnWidth(this.NumDocs, Config.Ref.CW07);
        this.SetMruColumnWidth(this.NumDocsInProgress, Config.Ref.CW08);
        this.SetMruColumnWidth(this.NumDocsSuccess, Config.Ref.CW09);
        this.SetMruColumnWidth(this.NumDocsFailure, Config.Ref.CW10);

        // Sizes the list view for the restored window size. The null EventArgs is unused, and
        // sender must be this form.
        this.RendsvcJobMonitorForm_Resize(this, null);

        // Sets the title for the first time, because the status moves from Undefined to Unknown.
        SetCurrentServiceStatus(ServiceStatus.Unknown, null);
        SetWorkingStatus();

        // The proc is static, so the form instance is passed as its context.
        this.m_listViewUpdateThread = new Thread(ListViewUpdateThreadProc);
        this.m_listViewUpdateThread.Name = "RJMLVUpdate";
        this.m_listViewUpdateThread.IsBackground = true;
        this.m_listViewUpdateThread.Start(this);
    }

    /// <summary>
    /// Saves geometry and column widths to the stored settings, then stops the poll thread. The
    /// poll thread posts to this thread only with BeginInvoke, never a blocking Invoke, so joining
    /// here does not wait on this thread. Closing can still take as long as the query in progress.
    /// </summary>
    private void RendsvcJobMonitorForm_FormClosing(object sender, FormClosingEventArgs e)
    {
        Config.Ref.LX = this.Location.X;
        Config.Ref.LY = this.Location.Y;
        
        Config.Ref.SW = this.Size.Width;
        Config.Ref.SH = this.Size.Height;
        
        Config.Ref.CW01 = this.JobID.Width;
        Config.Ref.CW02 = this.JobName.Width;
        Config.Ref.CW03 = this.PWDataSource.Width;
        Config.Ref.CW04 = this.User.Width;
        Config.Ref.CW05 = this.StartTime.Width;
        Config.Ref.CW06 = this.Duration.Width;
        Config.Ref.CW07 = this.NumDocs.Width;
        Config.Ref.CW08 = this.NumDocsInProgress.Width;
        Config.Ref.CW09 = this.NumDocsSuccess.Width;
        Config.Ref.CW10 = this.NumDocsFailure.Width;
        
        // Persists the values assigned just above, including widths for the ten columns other than
        // Status.
        Config.Ref.Write();

        if (null != this.m_listViewUpdateThread && this.m_listViewUpdateThread.IsAlive)
        {
            // WaitAny then returns index 0 and the loop breaks, letting Join return.
            this.m_closingEvent.Set();
            this.m_listViewUpdateThread.Join();
            this.m_listViewUpdateThread = null;
        }
        this.m_closingEvent = null;
    }

    /// <summary>
    /// Gives the list view the form's full width and the form's height minus the combo box height,
    /// computed from the outer size of the form passed as sender.
    /// </summary>
    private void RendsvcJobMonitorForm_Resize(object sender, EventArgs e)
    {
        RendsvcJobMonitorForm sndr = (RendsvcJobMonitorForm) sender;
        this.ActiveJobsListView.Width = sndr.Width;
        this.ActiveJobsListView.Height = sndr.Height - this.DataSourceComboBox.Height;
    }
    
    // Async thread procs.

    private static void ListViewUpdateThreadProc(object context)
    {
        // The static thread proc recovers the form instance from the context passed to
        // Thread.Start.
        RendsvcJobMonitorForm thiss = (RendsvcJobMonitorForm) context;

        // Order matters: index 0 (closing) is the only result that ends the loop. When both events
        // are set, WaitAny reports the lowest index, so closing wins over a pending requery.
        WaitHandle[] waits = {
            thiss.m_closingEvent.WaitHandle,
            thiss.m_requeryEvent.WaitHandle
        };
        
        for (;;)
        {
            // Reset happens before the query, not after it. A selection change that sets the event
            // during a slow query therefore stays signaled, and WaitAny returns at once for
            // another pass.
            thiss.m_requeryEvent.Reset();

            // A move to a new data source requires changing sessions.

            IntPtr sessionPtr = aaApi.GetCurrentSession();
            // The session is switched only when it differs, so the query targets whichever data
            // source the user last selected.
            if (sessionPtr != thiss.m_selectedSessionPtr)
            {
                aaApi.SetCurrentSession(thiss.m_selectedSessionPtr);
            }

            // Query the service's status, including jobs list.
            try
            {
                aaRendsvc.ServerStatus serverStatus = default(aaRendsvc.ServerStatus);
                bool statusSuccess = aaRendsvc.GetServerStatus(
                    aaRendsvc.GetServerStatusFlag.aaSSFlag_SettingsJobs, ref serverStatus);
                if (statusSuccess)
                {
                    // True only when the Authorized bit is present in Flags. For example, Flags
                    // containing that bit plus any others gives true, and Flags without it gives
                    // false.
                    thiss.m_isCallerAuthorized = ((uint)aaRendsvc.ServerStatusFlag.aaSSFlag_Authorized
                        == ((uint)serverStatus.Flags & (uint)aaRendsvc.ServerStatusFlag.aaSSFlag_Authorized)
                        ? true : false);

                    // Posted before the status is mapped, so the job list refreshes whatever the
                    // service status is.
                    thiss.PopulateListViewAsync(serverStatus.JobsData);

                    // Any service status other than the four cases below stays Unknown.
                    ServiceStatus ss = ServiceStatus.Unknown;
                    switch (serverStatus.ServiceStatus)
                    {
                        case aaRendsvc.ServiceStatus.aaSvcStatus_Running:
                            ss = ServiceStatus.Running;
                            break;
                        case aaRendsvc.ServiceStatus.aaSvcStatus_NotRunning:
                            ss = ServiceStatus.NotRunning;
                            break;
                        case aaRendsvc.ServiceStatus.aaSvcStatus_Pausing:
                            ss = ServiceStatus.Pausing;
                            break;
                        case aaRendsvc.ServiceStatus.aaSvcStatus_Paused:
                            ss = ServiceStatus.Paused;
                            break;
                    }
                    // The title changes only when the mapped status differs from the previous one.
                    thiss.SetCurrentServiceStatus(ss, null);
                }
                else
                {
                    // The last API error text is appended to the title, and passing null clears
                    // the list view.
                    string msg = aaApi.GetLastErrorMessage();
                    thiss.SetCurrentServiceStatus(ServiceStatus.Error, msg);
                    thiss.PopulateListViewAsync(null);
                }
            }
            catch
            {
                thiss.SetCurrentServiceStatus(ServiceStatus.Error, null);
                thiss.PopulateListViewAsync(null);
            }

            // Requery periodically or immediately if signaled.
            int idx = WaitHandle.WaitAny(waits, 5000);
            if (0 == idx)
            {
                break;
            }
        }
    }


    // RJM info helper functions.

    private void SetMruColumnWidth(ColumnHeader columnHeader, int mruWidth)
    {
        // A stored width of 0 is applied and hides the column, while a negative width keeps the
        // width from resources.
        if (mruWidth >= 0)
        {
            columnHeader.Width = mruWidth;
        }
    }

    /// <summary>
    /// Parameterless delegate type used so methods can re-post themselves through BeginInvoke.
    /// </summary>
    private delegate void VoidDelegate();

    /// <summary>
    /// Callable from any thread. Off the form thread, it posts itself and returns without waiting.
    /// On the form thread, Close raises FormClosing, which saves settings and stops the poll
    /// thread.
    /// </summary>
    private void CloseFormAsync()
    {
        if (this.InvokeRequired)
        {
            this.BeginInvoke((VoidDelegate) CloseFormAsync);
            return;
        }

        this.Close();
    }

    /// <summary>
    /// Called from both the poll thread and the form thread. It always records the new status but
    /// updates the title only on a change. For example, Error with message A followed by Error with
    /// message B leaves the message A title in place.
    /// </summary>
    private void SetCurrentServiceStatus(ServiceStatus serviceStatus, string msg)
    {
        ServiceStatus prev = this.m_currentServiceStatus;

        this.m_currentServiceStatus = serviceStatus;
        this.m_currentServiceStatusSetTime = DateTime.UtcNow;

        if (prev != this.m_currentServiceStatus)
        {
            string servstat;
            // Undefined and Unknown both fall through to the Unknown text.
            if (ServiceStatus.Running == serviceStatus)
            {
                servstat = (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_RendsvcServiceRunning);
            }
            else if (ServiceStatus.Pausing == serviceStatus)
            {
                servstat = (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_RendsvcServicePausing);
            }
            else if (ServiceStatus.Paused == serviceStatus)
            {
                servstat = (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_RendsvcServicePaused);
            }
            else if (ServiceStatus.NotRunning == serviceStatus)
            {
                servstat = (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_RendsvcServiceNotRunning);
            }
            else if (ServiceStatus.Error == serviceStatus)
            {
                servstat = (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_RendsvcServiceError);
            }
            else
            {
                servstat = (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_RendsvcServiceUnknown);
            }
            // A failed query gives the Error text followed by ": " and the API error message.
            if (!string.IsNullOrEmpty(msg))
            {
                servstat = servstat + ": " + msg;
            }
            // The status text is the single format argument of the caption pattern. The title is
            // set through SetTitleAsync because this method may run on the poll thread.
            this.SetTitleAsync(string.Format((string) rendsvccli.GetResourceString(
                rendsvccli.ResourceID.rid_RendsvcJobMonitorCaptionPat), servstat));
        }
    }
    
    /// <summary>
    /// Delegate type taking one object, so both the title string and the job array can be posted
    /// with BeginInvoke.
    /// </summary>
    private delegate void SetValueDelegate(object value);

    private void SetTitleAsync(object title)
    {
        if (this.InvokeRequired)
        {
            this.BeginInvoke((SetValueDelegate) SetTitleAsync, title);
            return;
        }

        this.Text = (string) title;
    }

    /// <summary>
    /// Rebuilds every row from scratch, and null leaves the list empty. Because of the rebuild,
    /// each refresh drops any selection. The FocusedItem that the menu handlers read is therefore a
    /// row from the latest refresh.
    /// </summary>
    private void PopulateListViewAsync(object data)
    {
        if (this.InvokeRequired)
        {
            this.BeginInvoke((SetValueDelegate) PopulateListViewAsync, data);
            return;
        }

        // The data is expected to be a JobData array or null, since the poll thread passes
        // serverStatus.JobsData or null.
        aaRendsvc.JobData[] jobsData = (aaRendsvc.JobData[]) data;

        // Replace list content.

        this.ActiveJobsListView.Items.Clear();
        if (null != jobsData)
        {
            foreach (aaRendsvc.JobData jobData in jobsData)
            {
                string status;
                // Processing is shown with the Setup string, and Pausing and Paused_Cancelled with
                // the service pausing text. Paused and Paused_Failed use the service paused text,
                // and any other status, Aborting included, shows the Unknown text.
                switch (jobData.JobStatus)
                {
                    case aaRendsvc.JobDataStatus.JobDataStatus_Creating:
                        status = (string) rendsvccli.GetResourceString(
                            rendsvccli.ResourceID.rid_tbl_JobDataStatus_Creating);
                        break;
                    case aaRendsvc.JobDataStatus.JobDataStatus_Processing:
                        status = (string) rendsvccli.GetResourceString(
                            rendsvccli.ResourceID.rid_tbl_JobDataStatus_Setup);
                        break;
                    case aaRendsvc.JobDataStatus.JobDataStatus_Pausing:
                    case aaRendsvc.JobDataStatus.JobDataStatus_Paused_Cancelled:
                        status = (string) rendsvccli.GetResourceString(
                            rendsvccli.ResourceID.rid_RendsvcServicePausing);
                        break;
                    case aaRendsvc.JobDataStatus.JobDataStatus_Paused:
                    case aaRendsvc.JobDataStatus.JobDataStatus_Paused_Failed:
                        status = (string) rendsvccli.GetResourceString(
                            rendsvccli.ResourceID.rid_RendsvcServicePaused);
                        break;
                    default:
                        status = (string) rendsvccli.GetResourceString(
                            rendsvccli.ResourceID.rid_RendsvcServiceUnknown);
                        break;
                }
                
                // One entry per column in InitializeComponent order. The start time is converted
                // from UTC to local time. Duration uses the "g" format, so 1 hour 2 minutes 3
                // seconds becomes "1:02:03". The job actions read the JobID text back with
                // int.Parse.
                string[] rowValues = { jobData.JobID.ToString(), jobData.JobName,
                    status, jobData.PWDataSource, jobData.User,
                    jobData.StartTimeUtc.ToLocalTime().ToString(),
                    jobData.Duration.ToString("g"), jobData.NumDocs.ToString(),
                    jobData.NumDocsInProgress.ToString(), jobData.NumDocsSuccess.ToString(),
                    jobData.NumDocsFailure.ToString() };
                ListViewItem lvi = new ListViewItem(rowValues);
                // ActiveJobsListView_MouseClick casts the Tag back to JobData to decide which menu
                // items apply.
                lvi.Tag = jobData;

                this.ActiveJobsListView.Items.Add(lvi);
            }
        }
    }
    
    /// <summary>
    /// Rebuilds the combo box from s_sessions, keeping the previous selection when its pointer is
    /// still registered and otherwise selecting the first item. Selection changes during the
    /// rebuild only update m_selectedSessionPtr, with no requery. The poll thread therefore picks
    /// up a fallback session on its next cycle, up to five seconds later.
    /// </summary>
    private void PopulateDataSourceComboBoxAsync()
    {
        if (this.InvokeRequired)
        {
            this.BeginInvoke((VoidDelegate) PopulateDataSourceComboBoxAsync);
            return;
        }

        // Saved first because Items.Clear fires SelectedIndexChanged with no selection, which
        // resets m_selectedSessionPtr to IntPtr.Zero.
        IntPtr prevSessionPtr = this.m_selectedSessionPtr;
        try
        {
            this.m_populatingDataSourceList = true;
            
            // Replace list content.

            this.DataSourceComboBox.Items.Clear();
            // AddSession and RemoveSession change the dictionary from other threads under this
            // lock.
            lock (s_sessions)
            {
                foreach (KeyValuePair<IntPtr, SessionItem> sessionItem in s_sessions)
                {
                    this.DataSourceComboBox.Items.Add(sessionItem.Value);
                    if (prevSessionPtr == sessionItem.Value.SessionPtr)
                    {
                        this.DataSourceComboBox.SelectedItem = sessionItem.Value;
                    }
                }
            }

            // Select first session if none selected.

            if (this.DataSourceComboBox.Items.Count > 0)
            {
                if (null == this.DataSourceComboBox.SelectedItem)
                {
                    // Items[0] is the alphabetically first datasource name, because the combo box
                    // is Sorted.
                    this.DataSourceComboBox.SelectedItem = this.DataSourceComboBox.Items[0];
                }

                // Repaint seems required to prevent flashing initial selection.
                this.DataSourceComboBox.Refresh();
            }
        }
        finally
        {
            // Cleared in finally, so later user selections still trigger requeries even if the
            // rebuild throws.
            this.m_populatingDataSourceList = false;
        }
    }

    // List view modes.

    private void SetWorkingStatus()
    {
        // Shows one placeholder row whose eleven cells match the eleven columns, with the querying
        // text in the JobName column. Refresh paints it at once, before the poll thread's result
        // replaces it.
        this.ActiveJobsListView.Items.Clear();
        string[] rowValues = { string.Empty,
            (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_tbl_Querying),
            string.Empty, string.Empty, string.Empty, string.Empty, string.Empty,
            string.Empty, string.Empty, string.Empty, string.Empty };

        ListViewItem lvw = new ListViewItem(rowValues);
        this.ActiveJobsListView.Items.Add(lvw);
        this.ActiveJobsListView.Refresh();
    }

    // Data source selection.

    private void DataSourceComboBox_SelectedIndexChanged(object sender, EventArgs e)
    {
        // SelectedItem is null while the list is cleared or empty, which maps to IntPtr.Zero.
        SessionItem si = (SessionItem) this.DataSourceComboBox.SelectedItem;
        this.m_selectedSessionPtr = null != si ? si.SessionPtr : IntPtr.Zero;

        // Only changes made by the user reach this block, because rebuilds set
        // m_populatingDataSourceList.
        if (!this.m_populatingDataSourceList)
        {
            SetWorkingStatus();
            // Resetting to Unknown hides the context menu until the new session reports Running.
            SetCurrentServiceStatus(ServiceStatus.Unknown, null);
            // Wakes the poll thread's WaitAny with index 1 for an immediate query.
            this.m_requeryEvent.Set();
        }
    }

    // List view event handlers.

    private void ActiveJobsListView_MouseClick(object sender, MouseEventArgs e)
    {
        // The menu is blocked only when both flags are false, so either IMS login or server
        // authorization is enough. The service must also be Running, the click must be a right
        // click, and the click must land on the focused row.
        if (false == this.m_isImsAuthenticated && false == this.m_isCallerAuthorized)
        {
            return;
        }
        
        if (this.m_currentServiceStatus != ServiceStatus.Running)
        {
            return;
        }

        if (MouseButtons.Right != e.Button)
        {
            return;
        }

        // The focused row is used rather than a hit test. The bounds check then rejects a right
        // click on empty space below the rows while some row still has focus.
        ListViewItem lvi = this.ActiveJobsListView.FocusedItem;
        if (null == lvi)
        {
            return;
        }

        if (!lvi.Bounds.Contains(e.Location))
        {
            return;
        }

        aaRendsvc.JobData jobData = (aaRendsvc.JobData) lvi.Tag;

        // The job status decides which items are visible. Aborting, Pausing, Paused_Cancelled and
        // any other status show no menu at all.
        switch (jobData.JobStatus)
        {
            case aaRendsvc.JobDataStatus.JobDataStatus_Creating:
            case aaRendsvc.JobDataStatus.JobDataStatus_Processing:
                // Running, stoppable, pauseable.
                this.StopJobMenuItem.Visible = true;
                this.PauseJobMenuItem.Visible = true;
                this.ResumeJobMenuItem.Visible = false;
                break;

            case aaRendsvc.JobDataStatus.JobDataStatus_Paused:
            case aaRendsvc.JobDataStatus.JobDataStatus_Paused_Failed:
                // Paused, stoppable, resumable.
                this.StopJobMenuItem.Visible = true;
                this.PauseJobMenuItem.Visible = false;
                this.ResumeJobMenuItem.Visible = true;
                break;

            case aaRendsvc.JobDataStatus.JobDataStatus_Aborting:
            case aaRendsvc.JobDataStatus.JobDataStatus_Pausing:
            case aaRendsvc.JobDataStatus.JobDataStatus_Paused_Cancelled:
                // Neither pausing nor resuming valid at this stage.
                return;

            default:
                return;
        }

        // The menu opens at the cursor's screen position.
        this.JobContextMenuStrip.Show(Cursor.Position);
    }

    // This app's job control actions.

    private void StopJob_Click(object sender, EventArgs e)
    {
        // Reads the focused row's job ID and name, asks for confirmation and an optional comment,
        // then runs the stop on separate threads. Join blocks this form's message loop until the
        // worker finishes and the progress form closes. The monitor window stays frozen, with a
        // wait cursor, until then.
        ListViewItem lvi = this.ActiveJobsListView.FocusedItem;
        if (null == lvi)
        {
            return;
        }

        SessionItem si = (SessionItem) this.DataSourceComboBox.SelectedItem;
        if (null == si)
        {
            return;
        }

        StopJobParams sjp = new StopJobParams();
        sjp.SessionPtr = this.m_selectedSessionPtr;
        // Parses the text that PopulateListViewAsync wrote from JobID.ToString.
        sjp.JobID = int.Parse(lvi.SubItems[0].Text);
        sjp.JobName = lvi.SubItems[1].Text;
        // The centre of this form in screen coordinates, handed to the progress form.
        sjp.ParentCenter = new Point(this.Location.X + this.Width / 2, this.Location.Y + this.Height / 2);

        // Confirm stop action.
        
        string jobname = sjp.JobName;
        RendsvcConfirmStopJobForm confirmStopJobForm = new RendsvcConfirmStopJobForm(jobname);
        if (DialogResult.OK != confirmStopJobForm.ShowDialog(this))
        {
            return;
        }

        // Comment stays null when the user leaves it empty.
        if (!string.IsNullOrEmpty(confirmStopJobForm.Comment))
        {
            sjp.Comment = confirmStopJobForm.Comment;
        }

        // Job control may require interaction with the service, so do this in the async thread.

        Thread progressFormThread = new Thread(StopJobProgressFormThreadProc);
        progressFormThread.Name = "RJMProgressForm";
        progressFormThread.IsBackground = true;
        try
        {
            Cursor.Current = Cursors.WaitCursor;
            progressFormThread.Start(sjp);
            // Returns only after Application.Run on the progress thread ends, which happens when
            // the worker closes the progress form.
            progressFormThread.Join();
        }
        finally
        {
            Cursor.Current = Cursors.Default;
        }
    }

    /// <summary>
    /// Shared by three threads. The click handler fills in the job fields, the progress thread sets
    /// ProgressForm before starting the worker, and the worker reads everything and closes
    /// ProgressForm at the end.
    /// </summary>
    private class StopJobParams
    {
        public RendsvcProgressForm ProgressForm;
        public Point ParentCenter;
        public IntPtr SessionPtr;
        public int JobID;
        public string JobName;
        public string Comment;
    }

    /// <summary>
    /// Creates the progress form on this thread and starts the worker only after ProgressForm is
    /// assigned, so the worker can close it. It then runs the form's message loop until that close.
    /// </summary>
    private static void StopJobProgressFormThreadProc(object context)
    {
        StopJobParams sjp = (StopJobParams) context;

        // Use a modeless form to give some progress feedback.

        string progressCaption = string.Format(
            (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_prog_StopJob_N), sjp.JobName);
        sjp.ProgressForm = new RendsvcProgressForm(
            progressCaption, sjp.ParentCenter);

        Thread stopJobThread = new Thread(StopJobThreadProc);
        stopJobThread.Name = "RJMStopJob";
        stopJobThread.IsBackground = true;
        stopJobThread.Start(sjp);

        Application.Run(sjp.ProgressForm);
    }

    /// <summary>
    /// Switches to the session captured at click time, so the stop targets the data source selected
    /// when the menu was used. It calls StopJob and, on failure with non-empty error text, shows a
    /// message box.
    /// </summary>
    private static void StopJobThreadProc(object context)
    {
        StopJobParams sjp = (StopJobParams) context;

        aaApi.SetCurrentSession(sjp.SessionPtr);

        if (!aaRendsvc.StopJob(aaRendsvc.StopJobFlag.aaCSJFlag_None, sjp.JobID, sjp.Comment))
        {
            string errStr = aaApi.GetLastErrorMessage();
            if (!string.IsNullOrEmpty(errStr))
            {
                MessageBoxIcon icon = MessageBoxIcon.Error;
                // The Warning icon is used only when the error ID equals this value and the detail
                // is one of the three listed strings. Every other failure shows Error.
                if (58968 == (int) aaApi.GetLastErrorId())
                {
                    string err = aaApi.GetLastErrorDetail();
                    if (err == "CallerAuthenticationRequired" || err == "PermissionDenied" || err == "JobDoesNotExist")
                    {
                        icon = MessageBoxIcon.Warning;
                    }
                }
                // The box is shown on the worker thread before the progress form is closed, so
                // progress stays visible until the box is dismissed.
                MessageBox.Show(errStr, (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_dlg_StopJob),
                    MessageBoxButtons.OK, icon);
            }
        }

        // Reached on success and on failure. It ends the progress thread's message loop, which
        // releases the Join in the click handler.
        sjp.ProgressForm.CloseFormAsync();
    }

    /// <summary>
    /// Same flow as StopJob_Click, without the confirmation dialog and comment. Join blocks this
    /// form until the pause attempt finishes.
    /// </summary>
    private void PauseJob_Click(object sender, EventArgs e)
    {
        ListViewItem lvi = this.ActiveJobsListView.FocusedItem;
        if (null == lvi)
        {
            return;
        }

        SessionItem si = (SessionItem) this.DataSourceComboBox.SelectedItem;
        if (null == si)
        {
            return;
        }

        PauseJobParams sjp = new PauseJobParams();
        sjp.SessionPtr = this.m_selectedSessionPtr;
        sjp.JobID = int.Parse(lvi.SubItems[0].Text);
        sjp.JobName = lvi.SubItems[1].Text;
        sjp.ParentCenter = new Point(this.Location.X + this.Width / 2, this.Location.Y + this.Height / 2);

        // Job control may require interaction with the service, so do this in the async thread.

        Thread progressFormThread = new Thread(PauseJobProgressFormThreadProc);
        progressFormThread.Name = "RJMProgressForm";
        progressFormThread.IsBackground = true;
        try
        {
            Cursor.Current = Cursors.WaitCursor;
            progressFormThread.Start(sjp);
            progressFormThread.Join();
        }
        finally
        {
            Cursor.Current = Cursors.Default;
        }
    }

    /// <summary>
    /// Same role as StopJobParams, without a comment field.
    /// </summary>
    private class PauseJobParams
    {
        public RendsvcProgressForm ProgressForm;
        public Point ParentCenter;
        public IntPtr SessionPtr;
        public int JobID;
        public string JobName;
    }

    /// <summary>
    /// Builds the pause caption, starts the pause worker after ProgressForm is assigned, and runs
    /// the progress form until the worker closes it.
    /// </summary>
    private static void PauseJobProgressFormThreadProc(object context)
    {
        PauseJobParams sjp = (PauseJobParams) context;

        // Use a modeless form to give some progress feedback.

        string progressCaption = string.Format(
            (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_prog_PauseJob_N), sjp.JobName);
        sjp.ProgressForm = new RendsvcProgressForm(
            progressCaption, sjp.ParentCenter);

        Thread stopJobThread = new Thread(PauseJobThreadProc);
        stopJobThread.Name = "RJMPauseJob";
        stopJobThread.IsBackground = true;
        stopJobThread.Start(sjp);

        Application.Run(sjp.ProgressForm);
    }
    
    /// <summary>
    /// Targets the session captured at click time and reports failures with the same
    /// warning-or-error rule as the stop worker. It closes the progress form in every case.
    /// </summary>
    private static void PauseJobThreadProc(object context)
    {
        PauseJobParams sjp = (PauseJobParams) context;

        aaApi.SetCurrentSession(sjp.SessionPtr);

        if (!aaRendsvc.PauseJob(aaRendsvc.PauseJobFlag.aaPSJFlag_None, sjp.JobID))
        {
            string errStr = aaApi.GetLastErrorMessage();
            if (!string.IsNullOrEmpty(errStr))
            {
                MessageBoxIcon icon = MessageBoxIcon.Error;
                if (58968 == (int) aaApi.GetLastErrorId())
                {
                    string err = aaApi.GetLastErrorDetail();
                    if (err == "CallerAuthenticationRequired" || err == "PermissionDenied" || err == "JobDoesNotExist")
                    {
                        icon = MessageBoxIcon.Warning;
                    }
                }
                MessageBox.Show(errStr, (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_dlg_PauseJob),
                    MessageBoxButtons.OK, icon);
            }
        }

        sjp.ProgressForm.CloseFormAsync();
    }

    /// <summary>
    /// Same flow as PauseJob_Click, for resuming a paused job. The menu item is only visible for
    /// Paused and Paused_Failed jobs.
    /// </summary>
    private void ResumeJob_Click(object sender, EventArgs e)
    {
        ListViewItem lvi = this.ActiveJobsListView.FocusedItem;
        if (null == lvi)
        {
            return;
        }

        SessionItem si = (SessionItem) this.DataSourceComboBox.SelectedItem;
        if (null == si)
        {
            return;
        }

        ResumeJobParams rjp = new ResumeJobParams();
        rjp.SessionPtr = this.m_selectedSessionPtr;
        rjp.JobID = int.Parse(lvi.SubItems[0].Text);
        rjp.JobName = lvi.SubItems[1].Text;
        rjp.ParentCenter = new Point(this.Location.X + this.Width / 2, this.Location.Y + this.Height / 2);

        // Job control may require interaction with the service, so do this in the async thread.

        Thread progressFormThread = new Thread(ResumeJobProgressFormThreadProc);
        progressFormThread.Name = "RJMProgressForm";
        progressFormThread.IsBackground = true;
        try
        {
            Cursor.Current = Cursors.WaitCursor;
            progressFormThread.Start(rjp);
            progressFormThread.Join();
        }
        finally
        {
            Cursor.Current = Cursors.Default;
        }
    }

    /// <summary>
    /// Same role as PauseJobParams, for the resume action.
    /// </summary>
    private class ResumeJobParams
    {
        public RendsvcProgressForm ProgressForm;
        public Point ParentCenter;
        public IntPtr SessionPtr;
        public int JobID;
        public string JobName;
    }
    
    /// <summary>
    /// Builds the resume caption, starts the resume worker after ProgressForm is assigned, and runs
    /// the progress form until the worker closes it.
    /// </summary>
    private static void ResumeJobProgressFormThreadProc(object context)
    {
        ResumeJobParams sjp = (ResumeJobParams) context;

        // Use a modeless form to give some progress feedback.

        string progressCaption = string.Format(
            (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_prog_ResumeJob_N), sjp.JobName);
        sjp.ProgressForm = new RendsvcProgressForm(
            progressCaption, sjp.ParentCenter);

        Thread stopJobThread = new Thread(ResumeJobThreadProc);
        stopJobThread.Name = "RJMResumeJob";
        stopJobThread.IsBackground = true;
        stopJobThread.Start(sjp);

        Application.Run(sjp.ProgressForm);
    }
    
    /// <summary>
    /// Targets the session captured at click time and reports failures with the same
    /// warning-or-error rule as the other workers. It closes the progress form whatever the
    /// outcome.
    /// </summary>
    private static void ResumeJobThreadProc(object context)
    {
        ResumeJobParams sjp = (ResumeJobParams) context;

        aaApi.SetCurrentSession(sjp.SessionPtr);

        if (!aaRendsvc.ResumeJob(aaRendsvc.ResumeJobFlag.aaRSJFlag_None, sjp.JobID))
        {
            string errStr = aaApi.GetLastErrorMessage();
            if (!string.IsNullOrEmpty(errStr))
            {
                MessageBoxIcon icon = MessageBoxIcon.Error;
                if (58968 == (int) aaApi.GetLastErrorId())
                {
                    string err = aaApi.GetLastErrorDetail();
                    if (err == "CallerAuthenticationRequired" || err == "PermissionDenied" || err == "JobDoesNotExist")
                    {
                        icon = MessageBoxIcon.Warning;
                    }
                }
                MessageBox.Show(errStr, (string) rendsvccli.GetResourceString(rendsvccli.ResourceID.rid_dlg_ResumeJob),
                    MessageBoxButtons.OK, icon);
            }
        }

        sjp.ProgressForm.CloseFormAsync();
    }
    
    // Form cleanup.

    protected override void Dispose(bool disposing)
    {
        // Managed resources are released only on an explicit dispose. The events and the container
        // are each checked for null first.
        if (disposing)
        {
            if (null != this.m_closingEvent)
            {
                this.m_closingEvent.Dispose();
            }

            if (null != this.m_requeryEvent)
            {
                this.m_requeryEvent.Dispose();
            }

            if (null != this.components)
            {
                this.components.Dispose();
            }
        }
        
        base.Dispose(disposing);
    }

}
}
