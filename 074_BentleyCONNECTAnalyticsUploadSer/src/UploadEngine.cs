/*
 * Drives the upload service from two timers. One runs a refresh every minute that renews
 * SELECTServer license usage when due and reloads the configured cloud services and their plugin
 * sources into m_activeSources; the other, every five seconds, starts one PluginSourceServicingJob
 * per authenticated source. All work runs as tasks from m_taskFactory, so Stop can dispose the
 * timers, set m_paused so later callbacks do nothing, and wait for running tasks. m_activeSources
 * is swapped and read under lock (this).
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;

using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.Logging.Provider;
using Bentley.SelectServer.Client;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    //
    // Analytics Upload service
    //
    internal class UploadEngine : IDisposable
        {
        private bool                                                    m_paused;
        private Timer                                                   m_refreshTimer;
        private Timer                                                   m_runTimer;
        private bool                                                    m_licenseOk;
        private Guid                                                    m_licenseUsageId;
        /// <summary>
        /// Keyed by service id, source id and plugin instance type; each reload builds a new
        /// dictionary and carries PluginRunInformation over for keys that still exist.
        /// </summary>
        private IDictionary<Tuple<Guid, Guid, Type>, PluginSourceServicingState>
                                                                        m_activeSources =
                                                                        new Dictionary <
                                                                            Tuple<Guid, Guid, Type>,
                                                                            PluginSourceServicingState
                                                                            > ();
        private readonly TaskFactory                                    m_taskFactory = new TaskFactory ();

        private const int                                               UploadServiceProductId = 2350;

        private const double                                            ConfigInspectionSpanInMinutes = 1;
        private const double                                            ProecessingKickOffSpanInSeconds = 5;

        /// <summary>
        /// The first license check is due 1.5 minutes after construction; with one-minute refreshes
        /// starting at Start, the refresh at about two minutes is the first to run it.
        /// </summary>
        private DateTime                                                m_nextLicCheck =
                                                                            DateTime.UtcNow +
                                                                            TimeSpan.FromMinutes (1.5);

        public UploadEngine ()
            {
            // Registers a log4net provider configured from this executable's .config file path, so
            // logging is ready before Start.
            var log = new Log4netProvider (ConfigurationManager.OpenExeConfiguration (
                ConfigurationUserLevel.None).FilePath);

            Bentley.Logging.LoggerConfig.registerLogInterface (log);
            }

        public void Start ()
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).info ("Service is starting");

            // Refresh runs immediately and then each minute; kick-off starts after two seconds and
            // repeats every five.
            m_refreshTimer  = new Timer (ConfigurationRefreshTimerCallback, null, TimeSpan.FromSeconds (0), TimeSpan.FromMinutes (ConfigInspectionSpanInMinutes));
            m_runTimer      = new Timer (KickOffTimerCallback,              null, TimeSpan.FromSeconds (2), TimeSpan.FromSeconds (ProecessingKickOffSpanInSeconds));
            }

        public void Pause ()
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).info ("Service is pausing");
            
            m_paused = true;
            }

        public void Continue ()
            {
            m_paused = false;
            // Refresh at once instead of waiting up to a minute for the next tick, since refresh
            // ticks were skipped while paused.
            m_taskFactory.StartNew (ConfigurationRefresh);
            }

        public void Stop ()
            {
            // Timers go first so no new callbacks are scheduled; m_paused then makes any callback
            // or OnWakeup that checks it afterwards return early, and WaitAll blocks until tracked
            // tasks finish.
            DisposeTimers ();
            
            m_paused = true;

            this.GetLogger (MethodBase.GetCurrentMethod ()).info ("Service is stopping");

            m_taskFactory.WaitAll ();
            }

        private void ConfigurationRefreshTimerCallback (object state)
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).trace ("Configuration refresh");

            if (m_paused)
                return;

            m_taskFactory.StartNew (ConfigurationRefresh);
            }

        private void KickOffTimerCallback (object state)
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).trace ("Work kick-off");

            if (m_paused)
                return;

            m_taskFactory.StartNew (OnWakeup);
            }

        private void ConfigurationRefresh (object state)
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).trace ("ConfigurationRefresh");

            // When the check is due, an accepted license is extended and otherwise a new usage is
            // started; the result sets the next check 15 minutes out when accepted or 6 hours out
            // when not. Configuration is reloaded on every refresh regardless.
            if (m_nextLicCheck < DateTime.UtcNow)
                {
                m_licenseOk = m_licenseOk ? ContinueLicenseUsage () : CheckLicense ();
                m_nextLicCheck = DateTime.UtcNow + (m_licenseOk ? TimeSpan.FromMinutes (15) : TimeSpan.FromHours (6));
                }

            ReadSources ();
            }

        private void OnWakeup (object state)
            {
            if (m_paused)
                return;

            this.GetLogger (MethodBase.GetCurrentMethod ()).trace ("Woken up to nudge plugin source servicing jobs");

            lock (this)
                {
                foreach (var instance in m_activeSources.Values)
                    {
                    // Sources whose service has a blank account or evidence get no job on this
                    // tick.
                    if (string.IsNullOrWhiteSpace (instance.Service.Authentication.Account) ||
                        string.IsNullOrWhiteSpace (instance.Service.Authentication.Evidence))
                        continue;

                    // Factories are rebuilt every wakeup from the current service settings and the
                    // source's token provider factory; the job gets m_taskFactory so tasks started
                    // through it are tracked too.
                    var payloadSinkFactory = new PayloadSinkFactory (instance.Service, instance.PluginRunInformation.SecurityTokenProviderFactory);
                    var projectStatusProviderFactory = new ProjectServiceStatusProviderFactory (instance.Service, instance.PluginRunInformation.SecurityTokenProviderFactory);
                    var job = new PluginSourceServicingJob (instance.PluginRunInformation, instance.Source, payloadSinkFactory, projectStatusProviderFactory, m_taskFactory);

                    m_taskFactory.StartJob (job);
                    }
                }
            }

        private void ReadSources ()
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).trace ("Reading configuration");
            
            var file = ServiceConfigManager.OpenFile ();
            // Services without plugins or without sources are dropped at load; each remaining
            // (service, source) pair becomes one entry.
            var uploadServices = ServiceConfigManager.LoadCloudServices (file, ServiceConfigManager.LoadFlags.IgnorePluginLess | ServiceConfigManager.LoadFlags.IgnoreSourceLess);
            var servicing = uploadServices.SelectMany (service => service.PluginSources.Select (source => new {service, source}));
            // A duplicate key makes ToDictionary throw, which ends this reload before the lock and
            // leaves m_activeSources unchanged; TaskMonitor logs the exception.
            var sources = servicing.ToDictionary (
                e => Tuple.Create (e.service.ServiceId, e.source.SourceId, e.source.PluginInstance.GetType ()),
                e => new PluginSourceServicingState (e.service, e.source));

            // Under the lock shared with OnWakeup, run information is copied from entries whose
            // key survives, so per-source state persists across reloads while entries removed from
            // configuration go with the old dictionary.
            lock (this)
                {
                foreach (var current in m_activeSources.Values)
                    {
                    var key = Tuple.Create (current.Service.ServiceId, current.Source.SourceId, current.Source.PluginInstance.GetType ());

                    if (sources.ContainsKey (key))
                        sources[key].PluginRunInformation = current.PluginRunInformation;
                    }

                m_activeSources = sources;
                }

            this.GetLogger (MethodBase.GetCurrentMethod ()).trace ("Done reading configuration");
            }

        /// <summary>
        /// Starts a license usage for product 2350 at this assembly's file version, storing its id
        /// in m_licenseUsageId. Returns true for LS_OK and also for LS_USAGE_EXCEEDED and
        /// LS_LICENSE_EXPIRED, which are logged as errors; any other status returns false.
        /// </summary>
        private bool CheckLicense ()
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).debug ("Checking license");

            var ver = FileVersionInfo.GetVersionInfo (GetType ().Assembly.Location);
            var verStr = ver.FileVersion;
            var res = LicenseClient.StartServerLicense (UploadServiceProductId, verStr, null, null, null, IntPtr.Zero,
                LicenseClient.LICCLIENT_NO_PROJECT_ID, ref m_licenseUsageId);

            if (LicenseStatus.LS_OK != res)
                this.GetLogger (MethodBase.GetCurrentMethod ()).error (
                    string.Format ("Failed to record a SELECTServer licensing usage: license status = {0}", res));
            if (LicenseStatus.LS_OK == res) this.GetLogger (MethodBase.GetCurrentMethod ()).info ("Product license is valid");
            else if (LicenseStatus.LS_USAGE_EXCEEDED != res && LicenseStatus.LS_LICENSE_EXPIRED != res)
                return false;

            return true;
            }

        /// <summary>
        /// Extends the usage held in m_licenseUsageId through EndServerProject. A result of 0 or
        /// LS_OK counts as extended; exceeded and expired are logged but still return true, and any
        /// other status returns false, so the next due check starts a new usage through
        /// CheckLicense.
        /// </summary>
        private bool ContinueLicenseUsage ()
            {
            this.GetLogger (MethodBase.GetCurrentMethod ()).debug ("Extending license usage");

            var res = LicenseClient.EndServerProject (ref m_licenseUsageId);
            if (res != 0 && (int)LicenseStatus.LS_OK != res)
                this.GetLogger (MethodBase.GetCurrentMethod ()).error (
                    string.Format ("Failed to extend a SELECTServer licensing usage: license status = {0}", res));
            if (res == 0 || (int)LicenseStatus.LS_OK == res) this.GetLogger (MethodBase.GetCurrentMethod ()).info ("Product license usage is extended");
            else if ((int)LicenseStatus.LS_USAGE_EXCEEDED != res && (int)LicenseStatus.LS_LICENSE_EXPIRED != res)
                return false;

            return true;
            }

        /// <summary>
        /// Fields are nulled before disposing, so a second call, as when Stop is followed by
        /// Dispose, finds null and disposes nothing twice.
        /// </summary>
        private void DisposeTimers ()
            {
            var refreshTimer = m_refreshTimer;
            var runTimer = m_runTimer;
            
            m_refreshTimer = null;
            m_runTimer = null;

            if (refreshTimer != null) refreshTimer.Dispose ();
            if (runTimer != null) runTimer.Dispose ();
            }

        public void Dispose ()
            {
            DisposeTimers ();
            }
        }
    }
