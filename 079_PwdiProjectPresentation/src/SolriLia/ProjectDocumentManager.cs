/*
 * Opens, switches and closes the single current project, which comes either from a DMS ODMA id or
 * from a project-share location. LoadProject turns an id into a document, refreshes its local
 * copy, and reports failures either in a message box or, when noModalMessages is set, through
 * Ump.Provider.WriteError. Both OpenProject overloads pass the loaded project to SelectProject,
 * which closes the previous project, installs the new one, updates the recent list and raises the
 * change notification. ProjectDocumentLocker sets DenyChangeProject for the span of a using block;
 * while it is set, the open methods only report whether the requested project is already current.
 * ProjectId packs name, path, ODMA id and connected project id into one pipe-separated string and
 * parses it back.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Utils;
using DmsApi.Interfaces;
using PwdiProjectPresentationDms;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Messages;
using DmsApi;
using PwdiProjectPresentation.FeatureTracking;
using System.Globalization;

namespace SolriLia
{
  public class ProjectId
  {
    /// <summary>
    /// The parsing constructor splits on this separator, while Id joins with a literal '|', so the
    /// two must stay the same character.
    /// </summary>
    private const char Separator = '|';

    public ProjectId(ProjectDocument p)
    {
      this.Name = p.Project.Name;
      this.Path = p.Project.ProjectPath;
      this.Odmaid = p.Odmaid;
      this.ConnectedProjectId = p.Project.ConnectProjectId;

    }

    /// <summary>
    /// Needs at least three fields, or split[1] or split[2] throws IndexOutOfRangeException; no
    /// field may itself contain '|', or the later fields shift. For example "Site|C:\p.x|odma-1"
    /// leaves ConnectedProjectId null, and a fourth field sets it.
    /// </summary>
    public ProjectId(string id)
    {
      var split = id.Split(Separator);
      this.Name = split[0];
      this.Path = split[1];
      this.Odmaid = split[2];

      if (split.Length > 3)
        this.ConnectedProjectId = split[3];
    }

    public string Name { get; private set; }

    public string Path { get; private set; }

    public string Odmaid { get; private set; }

    public string ConnectedProjectId { get; private set; }

    /// <summary>
    /// A null ConnectedProjectId joins as empty, so "a|b|c" plus null gives "a|b|c|", which parses
    /// back with ConnectedProjectId "" rather than null.
    /// </summary>
    public string Id
    {
      get
      {
        return this.Name +
          '|' +
          this.Path +
          '|' +
          this.Odmaid +
          '|' +
          this.ConnectedProjectId;
      }
    }
  }

  /// <summary>
  /// Denies project switching on the given manager from construction until Dispose, so it is meant
  /// for a using block; the flag is a plain bool rather than a count, so disposing the inner one of
  /// two nested lockers re-enables switching.
  /// </summary>
  public class ProjectDocumentLocker : IDisposable
  {
    private ProjectDocumentManager _pdm;

    public ProjectDocumentLocker(ProjectDocumentManager pdm)
    {
      this._pdm = pdm;
      this._pdm.DenyChangeProject = true;
    }

    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Only the disposing path clears the flag, so a locker that is never disposed leaves switching
    /// denied.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        this._pdm.DenyChangeProject = false;
      }
    }
  }

  public class ProjectDocumentManager : PropertyObservable
  {
    /// <summary>
    /// While true, OpenProject returns only whether the requested ODMA id is already current, and
    /// SelectProject rejects any project with a different id.
    /// </summary>
    internal bool DenyChangeProject { get; set; }

    public ProjectDocument CurrentProject { get; private set; }

    /// <summary>
    /// Set by OpenProject after a successful DMS open, to the folder ODMA id of the opened project.
    /// </summary>
    public string LastUsedProjectFolderOdmaId { get; set; }

    /// <summary>
    /// When false, non-ODMA ids are refused with a NoPSHosting error, both in LoadProject and in
    /// the ProjectId overload of OpenProject.
    /// </summary>
    public bool ProjectCanBeHostedOnShare { get; set; }

    /// <summary>
    /// Returns a project whose local copy has been refreshed, or null after reporting the failure,
    /// and never touches CurrentProject; it throws NotSupportedException when the loaded version is
    /// empty.
    /// </summary>
    public ProjectDocument LoadProject(string odmaId, RecentListViewModel recentList = null, bool noModalMessages = false)
    {
      IProjectDocument doc;

      if (odmaId.IsOdmaid())
      {
        var connection = Dms.Provider.GetConnectionByDocument(odmaId); ;
        // The read-only open runs only when the document's connection is missing, logged out or
        // not the active one, and acts as a test that the document can be reached; its odmaPath
        // and isFamilyPackage outputs are never used.
        if (connection == null || !connection.IsLoggedIn || Dms.Provider.ActiveConnection != connection)
        {
          string odmaPath = null;
          bool isFamilyPackage = true;

          if (!Dms.Provider.Document.Open(
          odmaId,
          OpenDocumentMode.ReadOnly,
          out odmaPath,
          out isFamilyPackage))
          {
            // Re-reads a logged-out connection, so the check below sees its state as it is after
            // the open attempt.
            if (connection != null && !connection.IsLoggedIn)
              connection = Dms.Provider.GetConnectionByDocument(odmaId);

            if (noModalMessages)
            {
              Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_, true);
              return null;
            }
            // Removal from the recent list is offered only when the connection is logged in and
            // the id is in the list; every other case gets the plain error box.
            if (connection != null && connection.IsLoggedIn && recentList != null)
            {
              var i = recentList.Items.FirstOrDefault(item => item.Odmaid == odmaId);
              if (i != null && MessageBoxResult.Yes == Ump.Provider.MsgBox(String.Format(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_0_Would_you_like_to_remove_it_from_Recent_Projects_list_, i.Moniker.GetFileName(), i.Moniker), PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.YesNo, MessageBoxImage.Error))
              {
                recentList.RemoveProjectItem(i);
              }
            }
            else
              Ump.Provider.MsgBox(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_, PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
            return null;
          }
        }

        // Reached when the connection was already active and logged in, or when the read-only open
        // succeeded.
        doc = new PwProjectDocument(DmsApi.Storage.DmsDocument.FromOdmaid(Dms.Provider, odmaId));
      }
      else
      {
        if (!ProjectCanBeHostedOnShare)
        {
          Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.NoPSHosting, true);
          return null;
        }

        // Any id that is not an ODMA id is treated as a project-share location.
        ProjectShareDocument psDoc = new ProjectShareDocument(odmaId);
        // status holds the HTTP result of the existence check: OK together with false means the
        // server answered but the project is missing, which gives the NotFound message, and any
        // other status is described through ErrorUtils.
        if (!psDoc.GetExist(out var status))
        {
          if (noModalMessages)
          {
            Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_, true);
            return null;
          }
          if (recentList != null)
          {
            var i = recentList.Items.FirstOrDefault(item => item.Odmaid == odmaId);
            if (i != null)
            {
              if (MessageBoxResult.Yes == Ump.Provider.MsgBox(
                string.Format(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_, i.Moniker),
                PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project,
                MessageBoxButton.YesNo,
                MessageBoxImage.Error))
              {
                recentList.RemoveProjectItem(i);
              }

              // A listed project gets only the removal prompt, and null is returned whatever the
              // user answers.
              return null;
            }
          }

          if (status == HttpStatusCode.OK)
            Ump.Provider.MsgBox(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_NotFound, PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
          else
            Ump.Provider.MsgBox(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + "\n" + PwdiProjectPresentation.Utils.ErrorUtils.ToErrorDescription(status, PwdiProjectPresentation.LocalizedStrings.Project), PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
          return null;
        }

        doc = psDoc;
      }


      // Both kinds of document must bring their local copy up to date; any status other than OK,
      // such as NotFound, aborts the load with an ErrorUtils description of that status.
      var result = doc.UpdateLocalCopy();

      if (result != HttpStatusCode.OK)
      {
        if (noModalMessages)
        {
          Ump.Provider.WriteError(
            PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + " " +
            ErrorUtils.ToErrorDescription(result, PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Project), true);
        }
        else
        {
          Ump.Provider.MsgBox(
            PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project_ + "\n" +
            ErrorUtils.ToErrorDescription(result, PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Project),
            PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
        }

        return null;
      }

      var project = new ProjectDocument(doc);
      // OpenProject(string) catches this exception and reports the project as corrupted.
      if (string.IsNullOrEmpty(project.Project.LoadedVersion))
        throw new NotSupportedException("Incorrect project format");

      return project;
    }

    /// <summary>
    /// A null from LoadProject returns false and leaves the current project in place, but any
    /// exception thrown while loading or selecting closes the current project and is reported as
    /// corruption.
    /// </summary>
    public bool OpenProject(string odmaid, RecentListViewModel list = null, bool noModalMessages = false)
    {
      using (new ScopesLogger())
      {
        if (DenyChangeProject)
        {
          if (CurrentProject != null)
            return CurrentProject.Odmaid == odmaid;
          return false;
        }

        try
        {
          var project = LoadProject(odmaid, list, noModalMessages);
          if (project == null)
            return false;

          if (odmaid.IsOdmaid())
          {
            // The cast relies on LoadProject wrapping every ODMA id in a PwProjectDocument.
            LastUsedProjectFolderOdmaId = ((PwProjectDocument)project.Document).FolderOdmaId;
          }

          return SelectProject(project, list);
        }
        catch (Exception e)
        {
          CloseCurrentProject();
          if (noModalMessages)
          {
            Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted, true);
            Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted + " - " + e.Message, false);
          }
          else
          {
            Ump.Provider.MsgBox(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Project_is_corrupted, PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
          }
        }

        return false;
      }
    }

    /// <summary>
    /// Returns true at once if the same ODMA id is already current. When DMS is logged in, or when
    /// no file exists at pid.Path, it defers to the string overload, which refreshes the local
    /// copy; otherwise it builds the project straight from the existing local file. Unlike the
    /// string overload, its catch keeps the current project open.
    /// </summary>
    public bool OpenProject(ProjectId pid, RecentListViewModel list = null, bool noModalMessages = false)
    {
      using (new ScopesLogger())
      {
        if (DenyChangeProject)
        {
          if (CurrentProject != null)
            return CurrentProject.Odmaid == pid.Odmaid;
          return false;
        }

        if (this.CurrentProject != null && this.CurrentProject.Odmaid == pid.Odmaid)
          return true;

        if (PwdiProjectPresentationDms.Dms.Provider.IsLoggedIn)
        {
          return this.OpenProject(pid.Odmaid, list, noModalMessages);
        }

        if (!File.Exists(pid.Path))
        {
          return this.OpenProject(pid.Odmaid, list, noModalMessages);
        }

        try
        {
          // This guard sits inside the try, but it returns before any exception can be raised.
          if (!pid.Odmaid.IsOdmaid() && !this.ProjectCanBeHostedOnShare)
          {
            Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.NoPSHosting, true);
            return false;
          }

          var project = new ProjectDocument(pid);
          if (string.IsNullOrEmpty(project.Project.LoadedVersion))
            throw new NotSupportedException("Incorrect project format");

          return SelectProject(project, list);
        }
        catch
        {
          if (noModalMessages)
          {
            Ump.Provider.WriteError(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project, true);
          }
          else
          {
            Ump.Provider.MsgBox(PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Cannot_open_the_project, PwdiProjectPresentation.LocalizedStrings.ProjectDocumentManager_OpenProject_Open_project, MessageBoxButton.OK, MessageBoxImage.Error);
          }
        }

        return false;
      }
    }

    /// <summary>
    /// The rejection checks run before CloseCurrentProject, so a project that is rejected for being
    /// under a lock, deleted, or both disconnected and flagged UpdateProjectOnOpen leaves the
    /// current project open.
    /// </summary>
    public bool SelectProject(ProjectDocument project, RecentListViewModel recentList)
    {
      using (new ScopesLogger())
      {        
        if (DenyChangeProject && this.CurrentProject != null && this.CurrentProject.Odmaid != project.Odmaid)
          return false;

        if (project.IsDeleted)
          return false;

        if (!project.IsConnected && project.Project != null && project.Project.UpdateProjectOnOpen)
          return false;

        // Listeners get two notifications: one with CurrentProject null from the close, then one
        // with the new project.
        this.CloseCurrentProject();

        this.CurrentProject = project;

        if (recentList != null)
        {
          // Records the new project's document in the recent list and clears the issues in the
          // project browser when a browser is attached.
          recentList.AddProjectDocument(project.Document);

          if (recentList.ProjectBrowserViewModel != null)
            recentList.ProjectBrowserViewModel.ClearIssuesCmd.Execute(null);
        }

        this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CurrentProject));
      }

      return true;
    }

    /// <summary>
    /// With no project open, this only sets CurrentProject to null and raises the change
    /// notification.
    /// </summary>
    public void CloseCurrentProject()
    {
      using (new ScopesLogger())
      {
        if (this.CurrentProject != null)
          this.CurrentProject.Close();

        this.CurrentProject = null;

        this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.CurrentProject));
      }
    }

    /// <summary>
    /// Optional; both TrackFeature overloads do nothing while it is null.
    /// </summary>
    public IFeatureTrackingProvider FeatureTracking { get; set; }

    internal void TrackFeature(string feature)
    {
      if (FeatureTracking != null)
        FeatureTracking.TrackFeatureUsage(feature, null);
    }
    internal void TrackFeature(string feature, string odmaid)
    {
      if (FeatureTracking != null)
        FeatureTracking.TrackFeatureUsage(feature, odmaid);
    }

    /// <summary>
    /// Reads and writes the culture shared by LocalizedStrings, so setting it changes every string
    /// read through that class, not only this manager's.
    /// </summary>
    public CultureInfo Culture
    {
      get { return PwdiProjectPresentation.LocalizedStrings.Culture; }
      set { PwdiProjectPresentation.LocalizedStrings.Culture = value; }
    }
  }
}
