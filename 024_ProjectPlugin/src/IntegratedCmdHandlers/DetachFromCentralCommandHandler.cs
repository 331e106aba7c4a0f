/*
 * Detaches a workshared Revit model held by a project item from its central model and publishes
 * the detached copy into a project folder that the user picks. Execute first checks, in order:
 * that the project document still exists, how the source is addressed (Revit server id, A360 id
 * with a signed-in user, or a local file with a central path), and that the model is not already
 * open. It then asks the user for a destination folder. Revit opens the model with worksets
 * discarded, saves it under a name derived by rule, and publishes it by one of two flows,
 * depending on how the folder is mapped. The destination folder is then refreshed and the outcome
 * is reported. CanExecute only enables the command for items in data-card folders that have a
 * document and a repository.
 */
using PwdiProject;
using PwdiProjectPresentation;
using ProjectPlugin.Cloud;
using ProjectPlugin.Utils;
using static ProjectPlugin.Utils.ClassicIntegration;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.Editors;
using System;
using System.IO;
using System.Windows;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProjectPresentation.Messages;
using SolriLia;
using Document = Autodesk.Revit.DB.Document;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  public class DetachFromCentralCommand : ObservableCommand
  {
    #region Fields

    private ProjectItem ProjectItem;
    #endregion

    #region Ctors
    public DetachFromCentralCommand(ProjectItem projectItem)
    {
      ProjectItem = projectItem;
    }

    #endregion

    #region [Overrides]
    public override void Execute(object parameter)
    {
      using (new ScopesLogger())
      {
        if (!Application.Instance.ProjectDocument.Document.Exists)
        {
            Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central,
              MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }
        string filePath;
        // Revit server and A360 items are addressed by their repository id, so no local file is
        // inspected for them.
        if (ProjectItem.IsRevitServerItem())
        {
          filePath = ProjectItem.Document.RepositoryId;
        }
        else if (ProjectItem.Document.Repository.RepositoryType == RepositoryType.A360)
        {
          filePath = ProjectItem.Document.RepositoryId;
          // An A360 detach cannot proceed without a Revit login user id, because the model is
          // fetched through the user's account.
          if (string.IsNullOrEmpty(Application.Instance.UIApp.Application.LoginUserId))
          {
              Ump.Provider.MsgBox(LocalizedStrings.YouShouldBeSignedInToOpen, LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central,
              MessageBoxButton.OK, MessageBoxImage.Hand);
            return;
          }
        }
        else
        {
          filePath = ProjectItem.GetLocalPath(true);
          if (!string.IsNullOrEmpty(filePath))
          {
            try
            {
              // For local files, the header is read without opening the model; an empty central
              // path means the file is not workshared, so there is nothing to detach.
              var info = BasicFileInfo.Extract(filePath);
              if (string.IsNullOrEmpty(info.CentralPath))
              {
                  Ump.Provider.MsgBox(string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_Not_Workshared, ProjectItem.Name),
                  LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
              }
            }
            catch
            {
                // Any failure while reading the file header is reported as a file made by a later
                // Revit version.
                Ump.Provider.MsgBox(LocalizedStrings.OperationFailedCreatedInLaterRevitVersion,
                LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central,
                MessageBoxButton.OK, MessageBoxImage.Hand);
              return;
            }
          }
        }
        // A360 is exempt here because its path is replaced later by the local path of the A360
        // accessor.
        if (ProjectItem.Document.Repository.RepositoryType != RepositoryType.A360 && string.IsNullOrEmpty(filePath))
        {
            Ump.Provider.MsgBox(string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_No_FilePath, ProjectItem.Name),
            LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }
        // A model already open in this session is refused, and the open check is matched by
        // repository type.
        if (ProjectItem.Document != null && ProjectItem.Document.Repository != null &&
            Application.Instance.IsDocumentOpened(filePath, ProjectItem.Document.Repository.RepositoryType))
        {
            Ump.Provider.MsgBox(string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_, ProjectItem.Name),
            LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }
        var browser = new ProjectItemsBrowser
        {
            Title = LocalizedStrings.DetachFromCentralCommand_Execute_Select_detach_destination,
          BrowserVm = new BrowserVm
          {
            Project = Application.Instance.ProjectDocument.Project,
            AllowedFolderRoles = new System.Collections.Generic.List<FolderRole> { FolderRole.Output, FolderRole.Document },
          }
        };
        // ShowDialog returns a nullable bool, so closing the dialog without a result (null) is
        // treated like Cancel.
        if (true == browser.ShowDialog())
        {
          var projectFolder = (ProjectFolder)browser.SelectedItem;
          var folder = DmsExtenstions.GetLocalPath(projectFolder, true);
          if (string.IsNullOrEmpty(folder))
          {
              Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
              LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
            return;
          }
          try
          {
            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.DetachFromCentral);
            var createdName = string.Empty;
            var bResult = false;
            // The wait cursor and the in-command state cover opening, saving, publishing and the
            // folder refresh, and are released before the result dialog is shown.
            using (new WaitCursor())
            using (new InCommandState(Application.Instance.ProjectViewModel))
            {
              // For A360 the generic accessor is replaced by one that retrieves the document;
              // either way, Revit opens the accessor's LocalPath, and the accessor is disposed
              // when the inner using block ends.
              var accessor = (IDocumentAccessor) new GenericDocumentAccessor(filePath, "");
              if (ProjectItem.Document.Repository.RepositoryType == RepositoryType.A360)
              {
                accessor = new A360DocumentAccessor(ProjectItem);
                if (!accessor.IsValid)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.DetachFromCentralCommand_Execute_Cannot_open_document,
                    LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
                  return;
                }
              }
              using (accessor)
              using (new RaiseSkipEventsProcessingFlag())
              using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
              {
                var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(accessor.LocalPath);
                // DetachAndDiscardWorksets yields a standalone copy, so the source model itself is
                // never changed.
                var doc = Application.Instance.UIApp.Application.OpenDocumentFile(modelPath,
                  new OpenOptions { DetachFromCentralOption = DetachFromCentralOption.DetachAndDiscardWorksets }) as Document;
                if (doc == null)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.DetachFromCentralCommand_Execute_Cannot_open_document,
                    LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
                  return;
                }
                // Drawing attributes are refreshed only for data-card items, and only when the
                // project asks for attribute updates on publish.
                if (ProjectItem.ParentFolder.FolderRole == FolderRole.DataCardFolder)
                {
                  var manager = Application.Instance.ProjectDocument;
                  if (ProjectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish)
                    doc.UpdateAttributes(ProjectItem, manager, false);
                }
                try
                {
                  // If the destination cannot be created, the opened copy is closed without saving
                  // before returning.
                  if (!Directory.Exists(folder))
                    Directory.CreateDirectory(folder);
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.DetachFromCentralCommand_Execute_Cannot_resove_destination_folder,
                    LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
                  doc.Close(false);
                  return;
                }
                // The source file name is appended first, e.g. folder C:\Out with source Model.rvt
                // gives C:\Out\Model.rvt; GetFilePathByRule may then rewrite this path using the
                // project-information attributes.
                folder = Path.Combine(folder, Path.GetFileName(accessor.LocalPath));
                string viewParams = null;
                var attributes = RevitUtils.GetAttributes(doc.ProjectInformation.Parameters, false, true);
                folder = Extenstions.GetFilePathByRule(projectFolder, folder, attributes);
                // The publish calls update fod by ref, and its lastFileOperation is checked
                // afterwards for Cancel, Skip or CreateVersion.
                var fod = new FileOperationDialogParams(FileOperation.CreateVersion, false, true);
                if (projectFolder.IsPwMapped)
                {
                  // In the mapped flow, an empty file is created at the target and published, then
                  // deleted. Unless the user cancelled or skipped, Revit saves the real model to
                  // that same path, the attributes are written to the created document, and the
                  // document is unlocked. Success depends only on createdName being non-empty.
                  using (File.Create(folder)) { }
                  createdName = DmsExtenstions.PublishFile(projectFolder, folder, out viewParams, ref fod, false, null);
                  File.Delete(folder);
                  if (fod.lastFileOperation == FileOperation.Cancel || fod.lastFileOperation == FileOperation.Skip)
                  {
                    doc.Close(false);
                    return;
                  }
                  var revitModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(folder);
                  doc.SaveAs(revitModelPath, new SaveAsOptions { OverwriteExistingFile = true });
                  attributes.AttributesToDmsDocument(createdName, projectFolder, null);
                  doc.Close(false);
                  Utils.Dms.Provider.Document.UnLock(createdName, true);
                  if (!string.IsNullOrEmpty(createdName))
                    bResult = true;
                }
                else
                {
                  // Otherwise the model is saved into a temporary folder (or to the rule path
                  // itself if none could be created) and published from there to a share or to a
                  // local folder.
                  using (var temp = TemporaryFolder.Create())
                  {
                    if (temp != null) folder = Path.Combine(temp.Path, Path.GetFileName(folder));
                    var revitModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(folder);
                    doc.SaveAs(revitModelPath, new SaveAsOptions { OverwriteExistingFile = true });
                    doc.Close(false);
                    if (projectFolder.IsProjectShareMapped)
                      bResult = (null != DmsExtenstions.PublishFileToShare(projectFolder, folder, ref fod));
                    else
                      bResult = !string.IsNullOrEmpty(DmsExtenstions.PublishFileToLocal(projectFolder, folder, ref fod));
                    // Returning here skips both the folder refresh and the result dialog.
                    if (!bResult || fod.lastFileOperation == FileOperation.Cancel || fod.lastFileOperation == FileOperation.Skip)
                      return;
                  }
                }
                if (fod.lastFileOperation == FileOperation.CreateVersion)
                  Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
              }
              // The refresh object is created and disposed at once with NeedUpdate set, for the
              // destination folder only.
              using (new ProjectFolderUpdated(Application.Instance.ProjectDocument, projectFolder)
              {
                viewModelGetter = () => Application.Instance.ProjectViewModel,
                NeedUpdate = true
              }) { }
            }
            // On failure the dialog adds expanded text naming the target file.
            new TaskDialog(LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central)
            {
              TitleAutoPrefix = false,
              MainInstruction = !bResult ?
                string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_Failed_to_publish, ProjectItem.Name) :
                string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_Success, ProjectItem.Name),
              ExpandedContent = !bResult ? string.Format(LocalizedStrings.Cannot_publish___0__, Path.GetFileName(folder)) : ""
            }.Show();
            return;
          }
          catch (Autodesk.Revit.Exceptions.FileNotFoundException)
          {
              // A Revit FileNotFoundException is reported the same way as an empty source path.
              Ump.Provider.MsgBox(string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_No_FilePath, ProjectItem.Name),
              LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK, MessageBoxImage.Hand);
            return;
          }
          catch (Exception ex)
          {
              // Any other exception is only written as a warning carrying its message; no result
              // dialog is shown.
              Ump.Provider.WriteWarning(string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_Exception_while_detach_from_central_, ex.Message), true);
            return;
          }
        }
      }
    }

    public override bool CanExecute(object parameter)
    {
      // ParentFolder is read without a null check, so CanExecute assumes every item has a parent
      // folder.
      return ProjectItem != null && FolderRole.DataCardFolder == ProjectItem.ParentFolder.FolderRole &&
             ProjectItem.Document != null && ProjectItem.Document.Repository != null;
    }
    #endregion
  }

  class ViewParameters : System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<string, string>> { }
}
