/*
 * Hosts the upload engine as a Windows service, with the service name set in InitializeComponent,
 * forwarding service start and stop to the engine.
 */
using System.ComponentModel;
using System.ServiceProcess;

namespace Bentley.CONNECT.Analytics.UploadService
{
    public partial class UploadService : ServiceBase
        {
        private readonly UploadEngine m_engine;

        /// <summary>
        /// The engine is built here, so its logging provider is registered when the service object
        /// is created, before OnStart.
        /// </summary>
        public UploadService ()
            {
            InitializeComponent ();

            m_engine = new UploadEngine ();
            }

        protected override void OnStart (string[] args)
            {
            m_engine.Start ();
            }

        protected override void OnStop ()
            {
            m_engine.Stop ();
            }

	    private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The engine is disposed after the base class, and its Dispose only releases its timers;
        /// waiting for running tasks happens in OnStop through Stop.
        /// </summary>
        protected override void Dispose (bool disposing)
            {
            if (disposing && (components != null))
                {
                components.Dispose ();
                }

            base.Dispose (disposing);

            if (disposing && m_engine != null)
                m_engine.Dispose ();
            }

        private void InitializeComponent ()
            {
            this.components = new System.ComponentModel.Container ();
            this.ServiceName = "ProjectWise Analytics Upload Service";
            }
        }
    }
