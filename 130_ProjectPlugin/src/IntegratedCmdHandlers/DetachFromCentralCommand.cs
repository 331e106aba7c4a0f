/*
 * Implements a command that detaches a Revit model stored in a Location folder from its central
 * file and places the detached copy in a publish or share folder the user picks. Execute first
 * checks the project, repository type, sign-in and worksharing state, and shows a message and
 * stops at the first failed check. It then asks for a destination folder and opens the model with
 * DetachAndPreserveWorksets. It saves the model under a name built from the folder's naming rule,
 * and either publishes it through the folder or saves it to disk and optionally publishes it to
 * the share. Finally it flags the folder for refresh and reports success or failure in a
 * TaskDialog.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Browsers;
using ZalteRenPresentation.Editors;
using ZalteRenPresentation.Messages;
using SolriLia;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  public class DetachFromCentralCommand : ObservableCommand
  {
    /// <summary>
    /// The item to detach, fixed at construction; every check and path in Execute is read from it.
    /// </summary>
    private readonly ProjectItem ProjectItem;

    /// <summary>
    /// Passes null for both base arguments, so the behaviour comes from the Execute and CanExecute
    /// overrides below.
    /// </summary>
    public DetachFromCentralCommand(ProjectItem projectItem) : base(null, null)
    {
      ProjectItem = projectItem;
    }

    public override void Execute(object parameter)
    {
      using (var tracer = new ScopesLogger())
      {
          // Stops before any other work if the project's document is gone, because every later
          // step reads that project.
          if (!Application.Instance.ProjectDocument.Document.Exists)
          {
            Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted,
                LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                MessageBoxImage.Hand);
            return;
          }

          // Holds a repository id for Revit Server and A360 items and a disk path otherwise; the
          // later checks and the generic document accessor both use it.
          string localFilePath;
          if (ProjectItem.IsRevitServerItem())
          {
            localFilePath = ProjectItem.Document.RepositoryId;
          }
          else if (ProjectItem.Document.Repository.RepositoryType == RepositoryType.A360)
          {
            localFilePath = ProjectItem.Document.RepositoryId;
            // An A360 document can only be reached by a signed-in user, so an empty LoginUserId
            // stops the command here.
            if (string.IsNullOrEmpty(Application.Instance.UIApp.Application.LoginUserId))
            {
              Ump.Provider.MsgBox(LocalizedStrings.YouShouldBeSignedInToOpen,
                  LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                  MessageBoxImage.Hand);
              return;
            }
          }
          else
          {
            // Only disk files are checked for worksharing: BasicFileInfo reads the file's header
            // without opening the model, and an empty CentralPath means there is no central to
            // detach from. An empty path skips this check and is caught by the next block.
            localFilePath = ProjectItem.GetLocalPath();
            if (!string.IsNullOrEmpty(localFilePath))
            {
              var fileInfo = BasicFileInfo.Extract(localFilePath);
              if (string.IsNullOrEmpty(fileInfo.CentralPath))
              {
                Ump.Provider.MsgBox(
                    string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_Not_Workshared, ProjectItem.Name),
                    LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                    MessageBoxImage.Hand);
                return;
              }
            }
          }


          // A360 is exempt because its accessor is built from the ProjectItem, not from
          // localFilePath. Every other type needs a non-empty path; for example, a Revit Server
          // item with an empty RepositoryId stops here.
          if (ProjectItem.Document.Repository.RepositoryType != RepositoryType.A360 &&
              string.IsNullOrEmpty(localFilePath))
          {
            Ump.Provider.MsgBox(
                string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_No_FilePath, ProjectItem.Name),
                LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                MessageBoxImage.Hand);
            return;
          }

          // Detaching opens the model again, so a model that is already open in the session for
          // this path and repository type is refused.
          if (null != ProjectItem.Document && null != ProjectItem.Document.Repository &&
              Application.Instance.IsDocumentOpened(localFilePath,
                  ProjectItem.Document.Repository.RepositoryType))
          {
            Ump.Provider.MsgBox(
                string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_, ProjectItem.Name),
                LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                MessageBoxImage.Hand);
            return;
          }

          // Destination picker limited to folders whose role is PublishFolder or Share.
          var browser = new ProjectItemsBrowser
          {
            Title = LocalizedStrings.DetachFromCentralCommand_Execute_Select_detach_destination,
            BrowserVm = new BrowserVm
            {
              Project = Application.Instance.ProjectDocument.Project,
              AllowedFolderRoles = new List<FolderRole> { FolderRole.PublishFolder, FolderRole.Share }
            }
          };

          // ShowDialog returns a nullable bool; comparing it with true treats both false and null
          // as no selection.
          if (true == browser.ShowDialog())
          {
            var selectedFolder = (ProjectFolder)browser.SelectedItem;
            try
            {
              Application.Instance.TrackFeatureUsage(FeatureTrackingIds.DetachFromCentral);

              // These are declared outside the usings because the result dialog after them reads
              // them. overwrite stays false unless a save or publish completes.
              var file = string.Empty;
              var publishedFile = string.Empty;
              var overwrite = false;
              using (new WaitCursor())
              {
                using (new InCommandState(Application.Instance.ProjectViewModel))
                {
                  //Get accessor for doc non-A360 could lead to open revit file
                  Cloud.IDocumentAccessor documentAccessor = new Cloud.GenericDocumentAccessor(localFilePath, "");
                  // For A360 the generic accessor is replaced by one built from the item, and an
                  // invalid accessor ends the command.
                  if (ProjectItem.Document.Repository.RepositoryType == RepositoryType.A360)
                  {
                    documentAccessor = new Cloud.A360DocumentAccessor(ProjectItem);
                    if (!documentAccessor.IsValid)
                    {
                      Ump.Provider.MsgBox(
                          LocalizedStrings.DetachFromCentralCommand_Execute_Cannot_open_document,
                          LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                          MessageBoxImage.Hand);
                      return;
                    }
                  }
                  // The accessor and the ProjectDocumentLocker are both disposed when this block
                  // ends, including on each early return inside it.
                  using (var accessor = documentAccessor)
                    using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
                    {
                      // DetachAndPreserveWorksets makes the opened document a detached copy that
                      // keeps its worksets; it is opened from the path the accessor reports.
                      var doc = Application.Instance.UIApp.Application.OpenDocumentFile(
                          ModelPathUtils.ConvertUserVisiblePathToModelPath(accessor.LocalPath),
                          new OpenOptions { DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets });

                      if (null == doc)
                      {
                        Ump.Provider.MsgBox(
                            LocalizedStrings.DetachFromCentralCommand_Execute_Cannot_open_document,
                            LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                            MessageBoxImage.Hand);
                        return;
                      }

                      // The destination is resolved only after the model has opened; an empty
                      // local path for the chosen folder stops with a missing-folder message.
                      file = selectedFolder.GetLocalPath();

                      if (string.IsNullOrEmpty(file))
                      {
                        Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist,
                            LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                            MessageBoxImage.Hand);
                        return;
                      }

                      // Drawing attributes are written into the detached model only when the item
                      // sits in a Location folder and its project has
                      // UpdateDrawingAttributesOnPublish set.
                      if (ProjectItem.ParentFolder.FolderRole == FolderRole.Location)
                      {
                        var proj = Application.Instance.ProjectDocument;
                        if (ProjectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish)
                        {
                          doc.UpdateAttributes(ProjectItem, proj);
                        }
                      }

                      try
                      {
                        // Any error while creating the destination directory is reported as an
                        // unresolvable folder and does not reach the outer catch.
                        if (!System.IO.Directory.Exists(file)) System.IO.Directory.CreateDirectory(file);
                      }
                      catch
                      {
                        Ump.Provider.MsgBox(
                            LocalizedStrings.DetachFromCentralCommand_Execute_Cannot_resove_destination_folder,
                            LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central,
                            MessageBoxButton.OK,
                            MessageBoxImage.Hand);
                        return;
                      }

                      // Example: folder dest and source model Tower.rvt give dest\Tower.rvt, which
                      // GetNameByRule may then rename using the project-information attributes.
                      file = System.IO.Path.Combine(file, System.IO.Path.GetFileName(accessor.LocalPath));
                      //apply name sheeNumer etc to file.
                      var att = doc.ProjectInformation.Parameters.GetAttributes(false, true);
                      file = selectedFolder.GetNameByRule(file, att);
                      var fop = new FileOperationDialogParams(FileOperation.Overwrite, false, true);
                      // For a folder with IsPwMapped, an empty placeholder file is created so that
                      // PublishFile has something to publish and returns the published name. The
                      // placeholder is deleted before the real model is saved to the same path.
                      if (selectedFolder.IsPwMapped)
                      {
                        using (System.IO.File.Create(file))
                        {
                        }

                        publishedFile = selectedFolder.PublishFile(file, out _, ref fop, false);
                        System.IO.File.Delete(file);
                        // Abort or Cancel in the publish dialog closes the detached model without
                        // saving and ends the command without showing the result dialog.
                        if (FileOperation.Abort == fop.lastFileOperation ||
                            FileOperation.Cancel == fop.lastFileOperation)
                        {
                          doc.Close(false);
                          return;
                        }
                        var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(file);
                        doc.SaveAs(modelPath, new SaveAsOptions { OverwriteExistingFile = true });
                        // The attributes go to the published document after the save. overwrite
                        // becomes true only if PublishFile returned a name.
                        att.AttributesToDmsDocument(publishedFile, selectedFolder);
                        doc.Close();

                        Dms.Provider.Document.UnLock(publishedFile);
                        if (!string.IsNullOrEmpty(publishedFile)) overwrite = true;
                      }
                      else
                      {
                        var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(file);
                        // The read-only flag is cleared on an existing target so that SaveAs with
                        // OverwriteExistingFile can replace the file.
                        if (System.IO.File.Exists(file))
                          System.IO.File.SetAttributes(file, System.IO.File.GetAttributes(file) & ~System.IO.FileAttributes.ReadOnly);

                        doc.SaveAs(modelPath, new SaveAsOptions { OverwriteExistingFile = true });
                        doc.Close();
                        // A share-mapped folder gets the saved file published afterwards. Abort or
                        // Cancel at that point returns after the file has already been saved and
                        // the model closed.
                        if (selectedFolder.IsProjectShareMapped)
                        {
                          selectedFolder.PublishFileToShare(file, ref fop);
                          if (FileOperation.Abort == fop.lastFileOperation ||
                              FileOperation.Cancel == fop.lastFileOperation)
                            return;
                        }

                        //os folder, no publish or move needed
                        overwrite = true;
                      }

                      // Versioning usage is recorded when the last file operation in either branch
                      // was Overwrite.
                      if (fop.lastFileOperation == FileOperation.Overwrite)
                        Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
                    }

                  // The selected folder's update object is created, flagged NeedUpdate and
                  // disposed at once. viewModelGetter is a lambda, so the view model is read when
                  // the object uses it, not when the object is built.
                  using (var prj = new ProjectFolderUpdated(Application.Instance.ProjectDocument, selectedFolder)
                  {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                  })
                  {
                    prj.NeedUpdate = true;
                  }
                }
              }

              // When overwrite is false the dialog shows the failure instruction with the target
              // file name in the expanded content; when it is true it shows the success
              // instruction with no expanded content.
              var td =
                  new TaskDialog(
                      LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central)
                  {
                    TitleAutoPrefix = false,
                    MainInstruction = !overwrite
                              ? string.Format(
                                  LocalizedStrings.DetachFromCentralCommand_Execute_Failed_to_publish,
                                  ProjectItem.Name)
                              : string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_Success, ProjectItem.Name),
                    ExpandedContent = !overwrite
                              ? string.Format(LocalizedStrings.Cannot_publish___0__, System.IO.Path.GetFileName(file))
                              : string.Empty
                  };

              td.Show();
            }
            catch (FileNotFoundException)
            {
              // This FileNotFoundException is the Revit exceptions type, because System.IO is not
              // imported; it is reported the same way as a missing file path.
              Ump.Provider.MsgBox(
                  string.Format(LocalizedStrings.DetachFromCentralCommand_Execute_No_FilePath, ProjectItem.Name),
                  LocalizedStrings.DetachFromCentralCommand_Execute_Detach_from_central, MessageBoxButton.OK,
                  MessageBoxImage.Hand);
            }
            catch (Exception ex)
            {
              // Any other exception is logged as a warning with its message instead of being shown
              // in a dialog.
              Ump.Provider.WriteWarning(
                  string.Format(
                      LocalizedStrings.DetachFromCentralCommand_Execute_Exception_while_detach_from_central_, ex.Message), true);
            }
          }
      }
    }

    public override bool CanExecute(object parameter)
    {
      // Enabled only when the item's parent folder has the Location role and the item has a
      // document and a repository; Execute relies on Document and Repository being non-null.
      return null != ProjectItem && FolderRole.Location == ProjectItem.ParentFolder.FolderRole && null != ProjectItem.Document && null != ProjectItem.Document.Repository;
    }
  }
}
