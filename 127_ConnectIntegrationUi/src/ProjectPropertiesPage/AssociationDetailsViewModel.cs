using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Input;
using System.Windows.Threading;
using Bentley.Connect.Client.API.V1;
using Bentley.Recommendation.API.V1;
using ConnectIntegration.Ui.Resources;
using ConnectIntegration.Ui.Utils;

namespace ConnectIntegration.Ui.ProjectPropertiesPage
{
  /// <summary>
  /// View model class for the AssociationDetailsView. Implements the corresponding business logic.
  /// </summary>
  internal class AssociationDetailsViewModel : DataLoadingViewModelBase
  {
    protected Guid m_projectId;
    private IEnumerable<ProjectProperty> m_projectProperties;
    private enum DataLoadStatus { NotAttempted, Queued, Loaded, Failed }
    private DataLoadStatus m_projectPropertiesLoadStatus;
    private string m_projectUrl;
    private DataLoadStatus m_projectUrlLoadStatus;
    private Cursor m_hyperlinkCursor = Cursors.Hand;

    /// <summary>
    /// Construct from a ConnectProjectInfo.
    /// </summary>
    public AssociationDetailsViewModel(Dispatcher dispatcher, ConnectProjectInfo project, bool allowModification)
      : base(dispatcher)
    {
      if (project == null)
      {
        Logging.LogError(Logging.GetMyNameSpace(this), "Invalid parameter 'project' passed to function.");
        throw new ArgumentNullException("project");
      }
      m_projectId = project.Id;

      if (project.Info.HasValue)
      {
        ConnectProjectProperties = ProjectProperties.Create(project.Info.Value, ProjectProperties.GetDefaultPropertyIgnoreList());
        m_projectPropertiesLoadStatus = DataLoadStatus.Loaded;
      }

      AllowModification = allowModification;

      this.NavigateCommand = new SimpleCommand((obj) => this.NavigateCommandAction(), true);
      this.ChangeAssociationCommand = new SimpleCommand((obj) => { this.OnAssociationChange.Raise(this, EventArgs.Empty); }, AllowModification);
      this.RemoveAssociationCommand = new SimpleCommand((obj) => { this.OnAssociationRemove.Raise(this, EventArgs.Empty); }, AllowModification);      
    }

    /// <summary>
    /// Set to true if modification of iModel with connect project is allowed.
    /// </summary>
    public bool AllowModification { get; private set; }

    /// <summary>
    /// List of the properties for the ConnectProjectId
    /// </summary>
    public IEnumerable<ProjectProperty> ConnectProjectProperties
    {
      get
      {
        if (m_projectPropertiesLoadStatus == DataLoadStatus.NotAttempted)
        {
          QueueProjectDataUpdate();
        }
        return m_projectProperties;
      }
      private set
      {
        SetPropertyAndNotify(ref m_projectProperties, value, "ConnectProjectProperties");
      }
    }

    /// <summary>
    /// URL for the anchorpoint of the project homepage on CONNECT Services.
    /// </summary>
    public string ConnectProjectUrl
    {
      get 
      {
        if (m_projectUrlLoadStatus == DataLoadStatus.NotAttempted)
        {
          QueueProjectDataUpdate();
        }
        return m_projectUrl; 
      }
      private set { SetPropertyAndNotify(ref m_projectUrl, value, "ConnectProjectUrl"); }
    }

    /// <summary>
    /// Queues an ASYNC operation to update the ConnectProject data
    /// </summary>
    private void QueueProjectDataUpdate()
    {
      if (m_projectPropertiesLoadStatus != DataLoadStatus.NotAttempted && m_projectUrlLoadStatus != DataLoadStatus.NotAttempted)
      {
        // nothing to retrieve
        return;
      }

      bool loadProjectProperties =
        (DataLoadStatus.NotAttempted == m_projectPropertiesLoadStatus);
      bool loadProjectUrl =
        (DataLoadStatus.NotAttempted == m_projectUrlLoadStatus);

      QueueDataLoad(() =>
        {
          if (loadProjectProperties)
          {
            Action onClientFailure = () => this.BeginUiInvoke(() =>
              {
                this.RaiseOnConnectionLost(EventArgs.Empty);
                m_projectPropertiesLoadStatus = DataLoadStatus.NotAttempted;
                m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.NotAttempted : m_projectUrlLoadStatus;
              });

            try
            {
              Bentley.Recommendation.API.V1.Service.Behavior behavior = 
                new Bentley.Recommendation.API.V1.Service.Behavior();
              behavior.AutoStartConnectClient = false;
              behavior.PromptForLogin = false;

              ProjectInfo projectInfo = Service.GetProjectInfo(
                m_projectId, 
                Thread.CurrentThread.CurrentUICulture.ToString(),
                behavior);

              // only include some of the ProjectProperties given by Service.GetProjectInfo in this UI
              ProjectProperties projectProperties = 
                ProjectProperties.Create(projectInfo, ProjectProperties.GetDefaultPropertyIgnoreList());

              this.BeginUiInvoke(
                () =>
                  {
                    this.ConnectProjectProperties = projectProperties;
                    m_projectPropertiesLoadStatus = DataLoadStatus.Loaded;
                  });
            }
            catch (ClientNotRunningException)
            {
              // could not connect because the client was closed - silently stop
              onClientFailure();
              return;
            }
            catch (NotLoggedInException)
            {
              // could not connect because the client is not logged in - silently stop
              onClientFailure();
              return;
            }
            catch (Exception ex)
            {
              Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"), 
                "Failed to get information about CONNECT project {0}.\nException: {1}",
                m_projectId, ex);
              this.BeginUiInvoke(
                () =>
                  {
                    this.RaiseOnError(ErrorEventArgs.Create(
                      UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS,
                      UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETINFO, 
                      ex));
                    m_projectPropertiesLoadStatus = DataLoadStatus.Failed;
                    m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.NotAttempted : m_projectUrlLoadStatus;
                  });
              return;
            }
          }

          if (loadProjectUrl)
          {
            ConnectClientAPI connectApi = null;
            try
            {
              connectApi = new ConnectClientAPI();
            }
            catch(Exception e)
            {
              Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"),
                "Failed to create ConnectClientAPI.\nException: {0}", e);
              this.BeginUiInvoke(
                () =>
                {
                  this.RaiseOnError(ErrorEventArgs.Create(
                    UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS,
                    UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_INITCLIENT,
                    e));
                  m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.Failed : m_projectUrlLoadStatus;
                });;
              return;
            }

            try
            {
              // only continue if the Connect client is running and logged in
              if (!connectApi.IsRunning() || !connectApi.IsLoggedIn())
              {
                this.BeginRaiseOnConnectionLost(EventArgs.Empty);
                m_projectUrlLoadStatus = DataLoadStatus.NotAttempted;
                return;
              }

              try
              {
                string connectProjectUrl = connectApi.GetProjectHomepage(m_projectId.ToString());

                if (string.IsNullOrEmpty(connectProjectUrl))
                {
                  Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"),
                    "Failed to retrieve URL for CONNECT project {0}",
                    m_projectId);
                  this.BeginUiInvoke(
                    () =>
                    {
                      this.RaiseOnError(ErrorEventArgs.Create(
                        UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS,
                        UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL, 
                        null));
                      m_projectUrlLoadStatus = DataLoadStatus.Failed;
                    });
                  return;
                }

                // Assign the ConnectProjectUrl in UI-thread.
                this.BeginUiInvoke(
                  () =>
                    {
                      this.ConnectProjectUrl = connectProjectUrl;
                      m_projectUrlLoadStatus = DataLoadStatus.Loaded;
                    });
              }
              catch (Exception ex)
              {
                Logging.LogError(Logging.GetMyNameSpace(this, "QueueProjectDataUpdate"),
                "Failed to retrieve URL for CONNECT project {0}.\nException: {1}",
                m_projectId, ex);
                this.BeginUiInvoke(
                  () =>
                  {
                    this.RaiseOnError(ErrorEventArgs.Create(
                      UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS,
                      UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL, 
                      ex));
                    m_projectUrlLoadStatus = DataLoadStatus.Failed;
                  });
                return;
              }
            }
            finally
            {
              connectApi.Dispose();
            }
          }
        });
        
      m_projectPropertiesLoadStatus = loadProjectProperties ? DataLoadStatus.Queued : m_projectPropertiesLoadStatus;
      m_projectUrlLoadStatus = loadProjectUrl ? DataLoadStatus.Queued : m_projectUrlLoadStatus;
    }

    #region Command Properties

    /// <summary>
    /// Get the current cursor for the hyperlink command. When the view connects the 
    /// hyperlink command the cursor will be modified during the command execution in
    /// the UI thread. To intercept the change of the cursor and restore the original
    /// cursor in DataLoadingViewModelBase's implementation the original cursor has to
    /// be temporarily cached. To that end the command cursor is stored in the view model as
    /// a property.
    /// </summary>
    public Cursor HyperlinkCursor
    {
      get { return m_hyperlinkCursor; }
      private set { this.SetPropertyAndNotify(ref m_hyperlinkCursor, value, "HyperlinkCursor"); }
    }

    /// <summary>
    /// Get the command for handling navigation to CONNECT websites
    /// </summary>
    public SimpleCommand NavigateCommand { get; private set; }

    /// <summary>
    /// Implementation of the 'NavigateCommand'.
    /// </summary>
    public void NavigateCommandAction()
    {
      if (ConnectProjectUrl == null)
      {
        return;
      }

      // adjust UI
      this.NavigateCommand.CanExecute = false;
      var previousCursor = HyperlinkCursor;
      HyperlinkCursor = Cursors.Wait;

      if (ConnectProjectUrl != null)
      {
        ConnectClientAPI connectApi = null;

        try
        {
          connectApi = new ConnectClientAPI();

          // only continue if the Connect client is running and logged in
          if (!connectApi.IsRunning() || !connectApi.IsLoggedIn())
          {
            RaiseOnConnectionLost(EventArgs.Empty);
            return;
          }

          // Get a sign-in address from Connect Services and navigate the browser to it:
          string connectProjectUrlSignIn = connectApi.GetA2PUrl(ConnectProjectUrl);
          System.Diagnostics.Process.Start(connectProjectUrlSignIn);
        }
        catch (Exception e)
        {
          Logging.LogError(Logging.GetMyNameSpace(this, "NavigateCommandAction"), 
            "Failed to determine authenticating homepage link for CONNECT project {0}.\nException: {1}",
            m_projectId, e);
          RaiseOnError(ErrorEventArgs.Create(
            UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_OPENHOMEPAGE,
            UiStrings.CI_UI_PROPERTIESPAGE_ADVM_ERR_SHOWDETAILS_GETURL, 
            e));
        }
        finally
        {
          if (connectApi != null)
          {
            connectApi.Dispose();
          }

          // restore UI adjustment
          this.HyperlinkCursor = previousCursor;
          this.NavigateCommand.CanExecute = true;
        }
      }
    }

    /// <summary>
    /// ChangeAssociationCommand property
    /// </summary>
    public ICommand ChangeAssociationCommand { get; private set; }

    /// <summary>
    /// Event for reacting on clicks on the ChangeAssociationCommand.
    /// </summary>
    public event EventHandler OnAssociationChange;

    /// <summary>
    /// RemoveAssociationCommand property.
    /// </summary>
    public ICommand RemoveAssociationCommand { get; private set; }

    /// <summary>
    /// Event for reacting on clicks on the RemoveAssociationCommand.
    /// </summary>
    public event EventHandler OnAssociationRemove;

    #endregion Command Properties
  }
}
