/*
 * Resolves the CONNECT portal address for a project, or the personal portal when the project id is
 * null, and publishes it through PortalUri for the bound view. The lookup runs on a pool thread
 * through the CONNECT client API: first the portal URL, then its A2P URL. Each request is stamped
 * with a tick-based id. Every callback marshalled back to the UI thread compares that id with the
 * latest one and drops results of superseded requests. A request is also skipped when the same
 * address was set within an expiration period, twenty minutes unless the registry overrides it.
 * LoadPortal remembers the project so ReloadPortal can repeat the last request.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Threading;

using Bentley.Connect.Client.API.V1;
using ConnectProjectsIntegration.Ui.Resources;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
    {
    /// <summary>
    /// A ViewModel wrapping a Portal view for the current project.
    /// </summary>
    internal class ProjectHomepageViewModel : DataLoadingViewModelBase
        {
        #region Fields

        private Uri m_portalUri;
        private DateTime m_portalUriTimestamp;
        /// <summary>
        /// Id of the newest request; a background task whose captured id no longer matches this
        /// value leaves PortalUri, the error and connection-lost events and the progress flag
        /// alone.
        /// </summary>
        private long m_lastQueuedPortalLinkLoadId;
        private Guid? m_lastLoadedProjectId;
         
        #endregion //Fields

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectHomepageViewModel"/> class.
        /// </summary>
        /// <param name="dispatcher">The Application's UI Dispatcher.</param>
        public ProjectHomepageViewModel (Dispatcher dispatcher)
            : base (dispatcher)
            {
            }

        #endregion //Constructor

        #region PortalUri property

        /// <summary>
        /// Gets or sets the URI of the Portal.
        /// </summary>
        public Uri PortalUri
            {
            get { return this.m_portalUri; }
            set 
                { 
                this.SetPropertyAndNotify (ref this.m_portalUri, value, "PortalUri");
                // The timestamp records each assignment and is what the expiration check in
                // QueuePortalLinkLoad measures against.
                this.m_portalUriTimestamp = DateTime.UtcNow;
                }
            }
        #endregion //PortalUri property

        /// <summary>
        /// Lazy, so the registry is read at most once per process, on the first expiration check.
        /// The current-user key is tried before the local-machine key and the first integer value
        /// found wins. A missing value, a non-integer value or a read exception leaves the
        /// 1200-second default in place; exceptions are only logged.
        /// </summary>
        private static readonly Lazy<TimeSpan> s_portalViewExpirationPeriod = new Lazy<TimeSpan> (
            () =>
                {
                int portalViewExpirationPeriodSeconds = 20 * 60;
                    
                string [] keyPaths = new string [] 
                    { 
                    @"HKEY_CURRENT_USER\" + Utils.Environment.ConnectProjectsRegistryKeyPath,
                    @"HKEY_LOCAL_MACHINE\" + Utils.Environment.ConnectProjectsRegistryKeyPath,
                    };

                foreach (var keyPath in keyPaths)
                    {
                    try
                        {
                        object periodValue = Microsoft.Win32.Registry.GetValue (keyPath, "PortalExpirationSeconds", null);
                        // Only an int is accepted, which is what the registry returns for a DWORD
                        // value; a string such as a number typed as text is ignored.
                        if (periodValue is int)
                            {
                            portalViewExpirationPeriodSeconds = (int) periodValue;
                            break;
                            }
                        }
                    catch (Exception ex)
                        {
                        Utils.Logging.LogWarning (Utils.Logging.GetMyNameSpace (typeof (ProjectHomepageViewModel)),
                                                  "Exception occured while reading the Portal expiration time from {0}: {1}",
                                                  keyPath,
                                                  ex);
                        }
                    }

                // Seconds are turned into a span, for example 1200 gives 00:20:00.
                return new TimeSpan (0, 0, portalViewExpirationPeriodSeconds);
                });

        #region PreviewPaneHomepageView

        /// <summary>
        /// Queues the loading of CONNECT Project Portal link.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        public void QueuePortalLinkLoad (Guid? projectId)
            {
            this.DataLoadInProgress = true;
            // Stamped on the calling thread before the task starts, and captured as a local, so
            // later calls overwrite the field while this task keeps its own id for comparison.
            this.m_lastQueuedPortalLinkLoadId = DateTime.UtcNow.Ticks;
            long myPortalLinkLoadId = this.m_lastQueuedPortalLinkLoadId;

            Task.Run (
                () =>
                    {
                    ConnectClientAPI api = null;
                    try
                        {
                        api = new ConnectClientAPI ();
                        // Without a running, logged-in client no portal URL can be fetched, so the
                        // view is told the connection is lost instead.
                        if (!api.IsRunning () || !api.IsLoggedIn ())
                            {
                            this.BeginUiInvoke (
                                () =>
                                    {
                                    // A newer request has been queued since, so this outdated
                                    // result is dropped.
                                    if (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId)
                                        return;

                                    this.RaiseOnConnectionLost (EventArgs.Empty);
                                    });

                            return;
                            }

                        string portalUrl = null;
                        if (projectId != null)
                            {
                            // Get the link to the Portal for the given project.
                            portalUrl = api.GetProjectHomepage (projectId.ToString ());
                            if (string.IsNullOrEmpty (portalUrl))
                                {
                                Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Failed to determine CONNECT project portal URL for project {0}.", projectId);
                                this.BeginUiInvoke (
                                    () =>
                                        {
                                        if (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId)
                                            return;

                                        this.RaiseOnError (ErrorEventArgs.Create (UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_PROJECTPORTAL, UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALURL));
                                        });

                                return;
                                }
                            }
                        else
                            {
                            // Get the link to the personal Portal.
                            portalUrl = api.GetBuddiUrl ("ConnectPortalUrl");
                            if (string.IsNullOrEmpty (portalUrl))
                                {
                                Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Failed to determine CONNECT personal portal URL.");
                                this.BeginUiInvoke (
                                    () =>
                                        {
                                        if (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId)
                                            return;

                                        this.RaiseOnError (ErrorEventArgs.Create (UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_USERPORTAL, UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALURL));
                                        });

                                return;
                                }
                            }

                        bool skipPortalUpdate = false;
                        // UiInvoke blocks until the lambda has run on the UI thread, so
                        // skipPortalUpdate is set before it is read below. The update is skipped
                        // if the request is superseded, or if the URL equals the current PortalUri
                        // and that was set no more than the expiration period ago. With the
                        // default 1200 s, an equal URI set 5 minutes earlier is skipped, one set
                        // 21 minutes earlier is loaded again. On a skip the progress flag is
                        // cleared here, since no later callback will do it.
                        this.UiInvoke(() =>
                            {
                            skipPortalUpdate = (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId) || ((new Uri (portalUrl) == this.PortalUri) && ((DateTime.UtcNow - m_portalUriTimestamp) <= s_portalViewExpirationPeriod.Value));
                            if (skipPortalUpdate)
                                this.DataLoadInProgress = false;
                            });

                        if (skipPortalUpdate)
                            {
                            Utils.Logging.LogDebug (Utils.Logging.GetMyNameSpace (this), "Skipping Portal update for {0}.", portalUrl);
                            return;
                            }

                        // Map Portal URL to A2P URL.
                        string a2pUrl = api.GetA2PUrl (portalUrl);
                        if (string.IsNullOrEmpty (a2pUrl))
                            {
                            Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Failed to determine authentication URL for portal URL {0}.", portalUrl);
                            this.BeginUiInvoke (
                                () =>
                                    {
                                    if (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId)
                                        return;

                                    this.RaiseOnError (ErrorEventArgs.Create (UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_PORTAL, UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_PORTALAUTHENTICATIONURL));
                                    });

                            return;
                            }

                        // This is an asynchronous call and we need to ensure this update won't override the last link update.
                        this.BeginUiInvoke (
                            () =>
                                {
                                // The check is repeated on the UI thread because another request
                                // may have been queued while the A2P URL was being fetched.
                                if (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId)
                                    return;

                                this.DataLoadInProgress = false;
                                this.PortalUri = new Uri (a2pUrl);
                                });      
                        }
                    catch (Exception ex)
                        {
                        Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Exception occurred while attempting to reload the Portal: {0}", ex);
                        this.BeginUiInvoke (
                            () =>
                                {
                                if (myPortalLinkLoadId != this.m_lastQueuedPortalLinkLoadId)
                                    return;

                                this.RaiseOnError (ErrorEventArgs.Create (UiStrings.CPI_UI_PREVIEWPANE_PHVM_ERR_PORTAL, errorDetails: null, exception: ex));
                                });
                        }
                    finally
                        {
                        // Runs on every exit path, including the early returns, so the client API
                        // object is disposed whenever it was created.
                        if (api != null)
                            api.Dispose ();
                        }
                    });
            }

        /// <summary>
        /// Loads the CONNECT Portal for the given project.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        public void LoadPortal (Guid? projectId)
            {
            this.QueuePortalLinkLoad (projectId);
            
            // Stored after the load is queued; null is remembered as well, so ReloadPortal would
            // then reload the personal portal.
            this.m_lastLoadedProjectId = projectId;
            }

        /// <summary>
        /// Reloads the Portal.
        /// </summary>
        public void ReloadPortal ()
            {
            // Repeats the request for the project last passed to LoadPortal, or the personal
            // portal if there was none.
            this.QueuePortalLinkLoad (this.m_lastLoadedProjectId);
            }

        #endregion //PreviewPaneHomepageView
        }
    }
