/*
 * Switches the content of one root ContentControl among views, driven by the associate model's
 * project ID and by events raised by each view model. Run picks the first view: the no-association
 * view when the ID is null, or the details view otherwise. From there, a change or create request
 * opens the project chooser dialog, whose chosen project is written to the model before its
 * details are shown. A remove request clears the ID and falls back to the no-association view.
 * Errors replace the content with an error view, and a lost connection shows a no-login view that
 * returns to the same details once login is available.
 */
namespace ConnectIntegration.Ui.ProjectPropertiesPage
{
  using System;
  using System.Collections.Generic;
  using System.Windows.Controls;

  using Bentley.Recommendation.API.V1;

  using ConnectIntegration.Ui.CommonControls;
  using ConnectIntegration.Ui.ProjectChooser;
  using ConnectIntegration.Ui.Utils;

  /// <summary>
  /// Routes interactions with the page UI to the appropriate views
  /// </summary>
  internal class PageUiRouter : IDisposable
  {
    /// <summary>
    /// Guards Run against repeat calls; it is never reset, so each instance routes only once.
    /// </summary>
    private bool m_running;

    /// <summary>
    /// Handle to the opened dialog.
    /// </summary>
    private IntPtr m_ownerWindowHandle;

    /// <summary>
    /// Root control of the dialog's content.
    /// </summary>
    private ContentControl m_rootControl;

    /// <summary>
    /// Data source that is used in the routing.
    /// </summary>
    private IBentleyConnectAssociate m_connectAssociateModel;

    /// <summary>
    /// Only passed on to each ProjectChooserDialog this router creates.
    /// </summary>
    private int m_gprProductId;

    // Set to true if modification of iModel with connect project is allowed.
    private bool m_allowModification;

    /// <summary>
    /// Holds no-login view models that have not yet raised login-available or error; those events
    /// remove them, and Dispose releases whatever is left.
    /// </summary>
    private readonly HashSet<IDisposable> m_disposables = new HashSet<IDisposable>();

    /// <summary>
    /// Regular constructor
    /// </summary>
    public PageUiRouter(IntPtr ownerWindowHandle, ContentControl rootControl, IBentleyConnectAssociate connectAssociateModel, int gprProductId, bool allowModification)
    {
      // Only rootControl and connectAssociateModel are checked; the window handle, product id and
      // flag are stored as given.
      if (rootControl == null)
      {
        Logging.LogError(Logging.GetMyNameSpace(this), "Invalid parameter 'rootControl' passed to function.");
        throw new System.ArgumentNullException("rootControl");
      }

      if (connectAssociateModel == null)
      {
        Logging.LogError(Logging.GetMyNameSpace(this), "Invalid parameter 'connectAssociateModel' passed to function.");
        throw new System.ArgumentNullException("connectAssociateModel");
      }

      m_ownerWindowHandle = ownerWindowHandle;
      m_rootControl = rootControl;
      m_connectAssociateModel = connectAssociateModel;
      m_gprProductId = gprProductId;
      m_allowModification = allowModification;
    }

    /// <summary>
    /// Run-method.
    /// </summary>
    public void Run()
    {
      if (m_running) return;
      m_running = true;

      if (!m_connectAssociateModel.ConnectProjectId.HasValue)
      {
        this.ShowNoAssociationView();
        return;
      }
      else
      {
        this.ShowAssociationDetailsView(new ConnectProjectInfo(m_connectAssociateModel.ConnectProjectId.Value));
        return;
      }
    }

    /// <summary>
    /// The no-login view stays shown until onLoginAvailableAction or ShowError puts other content
    /// into the root control.
    /// </summary>
    private void ShowNoLoginView(Action onLoginAvailableAction)
    {
      NoLoginView noLoginView = new NoLoginView();
      NoLoginViewModel viewModel = new NoLoginViewModel(m_rootControl.Dispatcher);
      m_disposables.Add(viewModel);
      // The action runs before the view model is disposed, so the next view is already shown by
      // the time it is released.
      viewModel.OnLoginAvailable += (sender, eventArgs) =>
      {
        onLoginAvailableAction();
        DisposeOf(viewModel);
      };
      viewModel.OnError += (sender, errorEventArgs) =>
      {
        this.ShowError(errorEventArgs);
        DisposeOf(viewModel);
      };
      noLoginView.DataContext = viewModel; // set view model
      m_rootControl.Content = noLoginView; // show view
    }

    private void ShowNoAssociationView()
    {
      NoAssociationView noAssociationView = new NoAssociationView();
      NoAssociationViewModel viewModel = new NoAssociationViewModel(m_allowModification);

      viewModel.OnCreateAssociation += (sender, eventArgs) =>
      {
        this.ShowProjectChooserDialog();
      };

      noAssociationView.DataContext = viewModel; // set view model
      m_rootControl.Content = noAssociationView; // show view
    }

    private void ShowAssociationDetailsView(ConnectProjectInfo connectProject)
    {
      AssociationDetailsView associationDetailsView = new AssociationDetailsView();
      AssociationDetailsViewModel viewModel = new AssociationDetailsViewModel(m_rootControl.Dispatcher, connectProject, m_allowModification);

      viewModel.OnAssociationChange += (sender, eventArgs) =>
      {
        this.ShowProjectChooserDialog();
      };

      viewModel.OnAssociationRemove += (sender, eventArgs) =>
      {
        // The ID is written straight to the model; nothing here calls CommitChanges or
        // RevertChanges, which is left to the owner of the model.
        m_connectAssociateModel.ConnectProjectId = null;
        this.ShowNoAssociationView();
      };

      viewModel.OnError += (sender, errorEventArgs) =>
      {
        this.ShowError(errorEventArgs);
      };

      viewModel.OnConnectionLost += (sender, eventArgs) =>
      {
        // The lambda captures connectProject, so after login the details of the same project are
        // rebuilt in a fresh view and view model.
        this.ShowNoLoginView(() => this.ShowAssociationDetailsView(connectProject));
      };

      associationDetailsView.DataContext = viewModel; // set view model
      m_rootControl.Content = associationDetailsView; // show view
    }

    private void ShowProjectChooserDialog()
    {
      ProjectChooserDialog projectChooser = new ProjectChooserDialog(m_ownerWindowHandle, m_rootControl.Dispatcher, m_gprProductId);
      projectChooser.OnEndWorkflow += (sender, chosenProject) =>
      {
        // A null result, for example when the chooser is closed without a choice, leaves both the
        // model and the current view unchanged.
        if (chosenProject.HasValue)
        {
          m_connectAssociateModel.ConnectProjectId = chosenProject.Value.ID;
          this.ShowAssociationDetailsView(new ConnectProjectInfo(chosenProject.Value));
        }
      };
      // The current ID, which may be null, is handed to the chooser.
      projectChooser.BeginRun(m_connectAssociateModel.ConnectProjectId);
    }

    private void ShowError(ErrorEventArgs errorEventArgs)
    {
      ErrorView errorView = new ErrorView();
      ErrorViewModel viewModel = new ErrorViewModel(errorEventArgs);
      errorView.DataContext = viewModel; // set view model
      m_rootControl.Content = errorView; // show view
    }

    /// <summary>
    /// Dispose all disposable objects, like the data loading view model objects.
    /// </summary>
    public void Dispose()
    {
      foreach (var disposable in m_disposables)
      {
        disposable.Dispose();
      }

      // Clearing after the loop, not inside it, avoids changing the set while it is being
      // enumerated.
      m_disposables.Clear();
    }

    /// <summary>
    /// Disposes the item and stops tracking it, so a later Dispose does not release it a second
    /// time.
    /// </summary>
    private void DisposeOf(IDisposable disposable)
    {
      disposable.Dispose();
      m_disposables.Remove(disposable);
    }
  }
}
