/*
 * Backs the association details page for one linked project: it holds the project id, loads the
 * project's property list and homepage URL in the background on first read, and opens the homepage
 * on command. Reading ConnectProjectProperties or ConnectProjectUrl while its status is
 * NotAttempted queues one background job that fetches whichever item is still missing. Results and
 * status changes are posted back through BeginUiInvoke. A missing client or login raises
 * OnConnectionLost and resets the statuses to NotAttempted, so the next read retries. Other
 * failures raise OnError and mark the item Failed.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using System.Threading;

using Bentley.Connect.Client.API.V1;
using Bentley.Recommendation.API.V1;

using ConnectProjectsIntegration.Ui.Resources;
using ConnectProjectsIntegration.Ui.Utils;

#pragma warning disable 1591

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
	internal class AssociationDetailsViewModel : DataLoadingViewModelBase
	{
		/// <summary>
		/// Id of the associated project, used for every service call and log message.
		/// </summary>
		protected Guid m_projectId;
		private IEnumerable<ProjectProperty> m_projectProperties;
		/// <summary>
		/// Only NotAttempted makes a getter queue a load, so Queued, Loaded and Failed all suppress
		/// another request.
		/// </summary>
		private DataLoadStatus m_projectPropertiesLoadStatus;
		private string m_projectUrl;
		private DataLoadStatus m_projectUrlLoadStatus;
		private Cursor m_hyperlinkCursor = Cursors.Hand;

		public AssociationDetailsViewModel(System.Windows.Threading.Dispatcher dispatcher, ConnectProjectInfo project, bool allowModification)
			: base(dispatcher)
		{
			if (project == null)
			{
				Logging.LogError(Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'project' passed to function.");
				throw new ArgumentNullException("project");
			}

			m_projectId = project.Id;

			// When the caller already supplies project info, the properties are built at once and
			// marked Loaded, so a later load fetches only the URL.
			if (project.Info != null)
			{
				ConnectProjectProperties = ProjectProperties.Create(project.Info.Value, ProjectProperties.GetDefaultPropertyIgnoreList());
				m_projectPropertiesLoadStatus = DataLoadStatus.Loaded;
			}

			NavigateCommand = new SimpleCommand(obj => NavigateCommandAction());
			AssociationButtonContext = new AssociationSplitButtonViewModel(allowModification);
		}

		public AssociationSplitButtonViewModel AssociationButtonContext
		{
			get;
			private set;
		}

		public IEnumerable<ProjectProperty> ConnectProjectProperties
		{
			get
			{
				// The getter itself starts loading, so a binding's first read triggers the fetch,
				// and the setter's notification later refreshes the view.
				if (m_projectPropertiesLoadStatus == DataLoadStatus.NotAttempted)
					QueueProjectDataUpdate();

				return m_projectProperties;
			}
			private set { SetPropertyAndNotify(ref m_projectProperties, value); }
		}

		public string ConnectProjectUrl
		{
			get
			{
				if (m_projectUrlLoadStatus == DataLoadStatus.NotAttempted)
					QueueProjectDataUpdate();

				return m_projectUrl;
			}
			private set { SetPropertyAndNotify(ref m_projectUrl, value); }
		}

		private void QueueProjectDataUpdate()
		{
			// Returns only when neither item needs loading; otherwise one job loads just the items
			// that do.
			if (m_projectPropertiesLoadStatus != DataLoadStatus.NotAttempted && m_projectUrlLoadStatus != DataLoadStatus.NotAttempted)
				return;

			// The choices are captured before queuing because the statuses change to Queued right
			// after QueueDataLoad and may change again on the UI thread while the job runs.
			bool loadProjectProperties = DataLoadStatus.NotAttempted == m_projectPropertiesLoadStatus;
			bool loadProjectUrl = DataLoadStatus.NotAttempted == m_projectUrlLoadStatus;
			QueueDataLoad(delegate() 
			{
				// Shared handler for a missing client or login. It resets the properties status,
				// and the URL status too if this job owned the URL, so a later read queues both
				// again.
				Action onConnectionLost = null;
				if (loadProjectProperties)
				{
					onConnectionLost = delegate()
					{
						BeginUiInvoke(delegate() 
						{
							RaiseOnConnectionLost(EventArgs.Empty);
							m_projectPropertiesLoadStatus = DataLoadStatus.NotAttempted;
							m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.NotAttempted : m_projectUrlLoadStatus;
						});
					};

					try
					{
						Service.Behavior serviceBehavior = new Service.Behavior();
						// With no client auto-start and no login prompt, a missing client or
						// session surfaces as the two exceptions caught below instead of blocking
						// the job.
						serviceBehavior.AutoStartConnectClient = false;
						serviceBehavior.PromptForLogin = false;

						// The culture name of the current thread is passed, for example "en-US".
						ProjectInfo loadedProject = Service.GetProjectInfo(m_projectId, Thread.CurrentThread.CurrentUICulture.ToString(), serviceBehavior);

						ProjectProperties projectProperties = ProjectProperties.Create(loadedProject, ProjectProperties.GetDefaultPropertyIgnoreList());
						BeginUiInvoke(delegate()
						{
							ConnectProjectProperties = projectProperties;
							m_projectPropertiesLoadStatus = DataLoadStatus.Loaded;
						});
					}
					catch (Bentley.Recommendation.API.V1.ClientNotRunningException)
					{
						onConnectionLost();
						// Returning here also skips the URL load, which onConnectionLost has left
						// NotAttempted for the retry.
						return;
					}
					catch (Bentley.Recommendation.API.V1.NotLoggedInException)
					{
						onConnectionLost();
						return;
					}
					catch (Exception ex)
					{
						Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"), 
							"Failed to get information about CONNECT project {0}.\nException: {1}", m_projectId, ex);
						
						BeginUiInvoke(delegate() 
						{
							RaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS, UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETINFO, ex));
							m_projectPropertiesLoadStatus = DataLoadStatus.Failed;
							// The URL is left NotAttempted rather than Failed, so a later read of
							// ConnectProjectUrl queues only the URL load.
							m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.NotAttempted : m_projectUrlLoadStatus;
						});
						return;
					}
				}

				// Reached only when properties were not requested or loaded without error, because
				// every failure path above returns.
				if (loadProjectUrl)
				{
					// The client is created in its own try so that a construction failure gets its
					// own error message and the finally below disposes only a created client.
					ConnectClientAPI connectClient = null;
					try
					{
						connectClient = new ConnectClientAPI();
					}
					catch (Exception ex)
					{
						Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"), 
							"Failed to create ConnectClientAPI.\nException: {0}", ex);
						BeginUiInvoke(delegate()
						{
							RaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS, UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_INITCLIENT, ex));
							m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.Failed : m_projectUrlLoadStatus;
						});
						return;
					}

					try
					{
						// A stopped client or missing login counts as a connection loss, not an
						// error, and the router shows the login view in response.
						if (!connectClient.IsRunning() || !connectClient.IsLoggedIn())
						{
							BeginRaiseOnConnectionLost(EventArgs.Empty);
							m_projectUrlLoadStatus = DataLoadStatus.NotAttempted;
							return;
						}

						try
						{
							string connectProjectUrl = connectClient.GetProjectHomepage(m_projectId.ToString());
							// A null or empty homepage is reported the same way as an exception
							// and marks the URL Failed.
							if (string.IsNullOrEmpty(connectProjectUrl))
							{
								Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"), 
									"Failed to retrieve URL for CONNECT project {0}", m_projectId);
								BeginUiInvoke(delegate()
								{
									RaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS, UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL, null));
									m_projectUrlLoadStatus = DataLoadStatus.Failed;
								});
								return;
							}

							BeginUiInvoke(delegate() 
							{
								ConnectProjectUrl = connectProjectUrl;
								m_projectUrlLoadStatus = DataLoadStatus.Loaded;
							});
						}
						catch (Exception ex)
						{
							Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"), 
								"Failed to retrieve URL for CONNECT project {0}.\nException: {1}", m_projectId, ex);
							BeginUiInvoke(delegate()
							{
								RaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS, UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL, ex));
								m_projectUrlLoadStatus = DataLoadStatus.Failed;
							});
							return;
						}
					}
					finally
					{
						// Runs on every exit from the try, including the early returns.
						connectClient.Dispose();
					}
				}
			});

			// Statuses become Queued only after the job is handed off, so repeated getter reads
			// during loading do not queue it again.
			m_projectPropertiesLoadStatus = loadProjectProperties ? DataLoadStatus.Queued : m_projectPropertiesLoadStatus;
			m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.Queued : m_projectUrlLoadStatus;
		}

		public Cursor HyperlinkCursor
		{
			get { return m_hyperlinkCursor; }
			private set { SetPropertyAndNotify(ref m_hyperlinkCursor, value); }
		}

		public SimpleCommand NavigateCommand
		{
			get;
			private set;
		}

		/// <summary>
		/// Disables the command and shows a wait cursor while the link is resolved. The finally
		/// block restores both on every path, including the connection-loss return.
		/// </summary>
		public void NavigateCommandAction()
		{
			NavigateCommand.CanExecute = false;
			Cursor oldCursor = HyperlinkCursor;
			HyperlinkCursor = Cursors.Wait;

			// Reading ConnectProjectUrl may itself queue the URL load. While the URL is null,
			// nothing is opened and the cursor and command are restored at once.
			if (ConnectProjectUrl != null)
			{
				ConnectClientAPI connectClient = null;
				try
				{
					connectClient = new ConnectClientAPI();
					if (!connectClient.IsRunning() || !connectClient.IsLoggedIn())
					{
						RaiseOnConnectionLost(EventArgs.Empty);
						return;
					}

					// The stored homepage URL is passed through GetA2PUrl, and Process.Start hands
					// the result to the shell to open.
					String authenticatingConnectProjectLocation = connectClient.GetA2PUrl(ConnectProjectUrl);

					System.Diagnostics.Process.Start(authenticatingConnectProjectLocation);
				}
				catch (Exception ex)
				{
					Logging.LogError(Logging.GetMyNameSpace(this, "NavigateCommandAction"), "Failed to determine authenticating homepage link for CONNECT project {0}.\nException: {1}", m_projectId, ex);
					RaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_OPENHOMEPAGE, UiStrings.CPI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL, ex));
				}
				finally
				{
					if (connectClient != null)
						connectClient.Dispose();
					HyperlinkCursor = oldCursor;
					NavigateCommand.CanExecute = true;
				}
			}
			else
			{
				HyperlinkCursor = oldCursor;
				NavigateCommand.CanExecute = true;
			}
		}

        /// <summary>
        /// Per-item load state. Nothing in this class moves a Failed item back to NotAttempted.
        /// </summary>
        private enum DataLoadStatus
        {
            NotAttempted,
            Queued,
            Loaded,
            Failed
        }
	}
}
