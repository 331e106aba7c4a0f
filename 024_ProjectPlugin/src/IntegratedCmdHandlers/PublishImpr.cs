/*
 * Publishes the active 3D Revit view into a project folder by reflecting into a separately loaded
 * converter assembly, then uploads the produced file to the folder's mapped repository. Execute
 * checks the view and folder, logs in to the folder's Dms connection when it is Pw-mapped, makes
 * sure the local output directory exists and deletes any old file at the rule-derived path. The
 * export runs inside a Revit command context, on an ExportData object built by reflection and
 * configured through SetProperty. A ProjectFolderUpdated scope then publishes the file to the Pw
 * and/or share mapping, stamps source-model data on the matching folder item and requests a folder
 * refresh.
 */
using Messages = PwdiProjectPresentation.Messages;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using ProjectPlugin.Utils;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  /// <summary>
  /// Command bound to one project folder; Execute replaces _folder with the reloaded folder of the
  /// same Id, so later calls on this instance use that folder, or see null and become disabled if
  /// it was not found.
  /// </summary>
  public class PublishImpr : ObservableCommand
  {
    private ProjectFolder _folder = null;

    /// <summary>
    /// The base receives nulls and 0; the command's behaviour comes from the CanExecute and Execute
    /// overrides below.
    /// </summary>
    public PublishImpr(ProjectFolder folder) 
      : base(null, null, null, 0)
    {
      _folder = folder;
    }

    /// <summary>
    /// Enabled only when a document is open with an active 3D view and the folder has a mapped
    /// repository folder; the parameter is ignored, and Execute calls this again before doing
    /// anything.
    /// </summary>
    public override bool CanExecute(object parameter)
    {
      return  (null != Application.Instance.UIApp.ActiveUIDocument) && 
              (null != Application.Instance.UIApp.ActiveUIDocument.ActiveView) && 
              (ViewType.ThreeD == Application.Instance.UIApp.ActiveUIDocument.ActiveView.ViewType) && 
              (null != _folder) && (null != _folder.MappedRepositoryFolder);
    }

    #region NET.Framework Reflection helper
    /// <summary>
    /// Looks up a public property by name and silently does nothing when the type has no such
    /// property, so a missing property in the converter assembly leaves that option at its default
    /// instead of throwing.
    /// </summary>
    internal static void SetProperty(object obj, string propertyName, object value)
    {
      PropertyInfo dataProperty = obj.GetType().GetProperty(propertyName);

      if (null != dataProperty)
        dataProperty.SetValue(obj, value, null );
    }

    #endregion

    /// <summary>
    /// Publish iModel via DWG 
    /// </summary>
    public override void Execute(object parameter)
    {
      // The logging scope lasts until Execute returns, including every early return below.
      using var _ = new ScopesLogger();

      if (!CanExecute(_folder))
        return;

      // When the project's backing document no longer exists, the user is told the project was
      // deleted and nothing is exported.
      if (!Application.Instance.ProjectDocument.Document.Exists)
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.PublishImpr_Execute_Publishing_iModel,
          MessageBoxButton.OK, MessageBoxImage.Error);
        return;
      }

      string publishToFolder = _folder.GetLocalPath(true); 
      // For a Pw-mapped folder the folder's Dms connection must already be logged in or log in
      // now; otherwise Execute returns without any message.
      if (_folder.IsPwMapped)        
      {
        var odmaid = _folder.GetPwFolderOdmaid();
        var connection = Dms.Provider.GetConnectionByFolder(odmaid);
        if (connection == null || (!connection.IsLoggedIn && !connection.Login()))
          return;
      }

      // An empty local path means the folder has no usable output location, so the publish stops
      // with an error box.
      if (string.IsNullOrEmpty(publishToFolder))
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.PublishImpr_Execute_Publishing_iModel,
            MessageBoxButton.OK, MessageBoxImage.Error);
        return;
      }

      try
      {
        // Any exception while creating the directory, such as an invalid path or denied access,
        // ends with the cannot-resolve message.
        if (!Directory.Exists(publishToFolder))
          Directory.CreateDirectory(publishToFolder);
      }
      catch
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Cannot_resolve_the_destination_path, LocalizedStrings.PublishImpr_Execute_Publishing_iModel,
            MessageBoxButton.OK, MessageBoxImage.Error);
        return;
      }

      // The converter types are resolved by name; if the ProgressManager type, its string
      // constructor, the ExportData type or its static FILE_EXTENSION property is missing, Execute
      // returns without telling the user.
      Type progressHandlerType = Application.Instance.ImprAssembly.GetType("Revit.DwgDgnConverter.ProgressManager");
      if (null == progressHandlerType)
        return;
      ConstructorInfo progressHandlerConstructor = progressHandlerType.GetConstructor(new Type[] { typeof(string) });
      if (null == progressHandlerConstructor)
        return;
      var progressMan = progressHandlerConstructor.Invoke(new object[] {LocalizedStrings.PublishImpr_Execute_Publishing_iModel});
      if (null == progressMan)
        return;
      Type exportDataType = Application.Instance.ImprAssembly.GetType("Revit.DwgDgnConverter.ExportData");
      if (null == exportDataType)
        return;
      PropertyInfo propInfoFileExt = exportDataType.GetProperty("FILE_EXTENSION", BindingFlags.Static | BindingFlags.Public);
      if (null == propInfoFileExt)
        return;


      // The first public constructor is invoked later with the Revit application, document and
      // view; an argument mismatch throws inside the export callback and is reported as a failed
      // publish.
      var exportDataTypeConstructor = exportDataType.GetConstructors().First();

      // Usage is recorded before the export, so it is counted even when the export then fails.
      Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishIMPR);

      // The view's parameters feed both the folder naming rule and, for a Pw-mapped folder, the
      // document attributes written after upload.
      var attributes = RevitUtils.GetAttributes((Application.Instance.UIApp.ActiveUIDocument.ActiveView as Element).Parameters, false, true);
      string ext = propInfoFileExt.GetValue(null) as string;
      // Document "Tower.v2" and view "3D: East" give "Tower-v2 3D - East" plus FILE_EXTENSION; the
      // replacements run before the extension is appended, so its dot survives.
      string filename = (Application.Instance.UIApp.ActiveUIDocument.Document.Title + " " + Application.Instance.UIApp.ActiveUIDocument.ActiveView.Title).Replace(":", " -").Replace('.', '-') + ext;
      string filepath = Path.Combine(publishToFolder, filename);
      // The naming rule may rewrite the path, so filename is recomputed; that name is what the
      // exporter writes and what the folder item is later matched by.
      filepath = _folder.GetFilePathByRule(filepath, attributes);
      filename = Path.GetFileName(filepath);
      
      try
      {
        // Deleting old output first keeps the existence and size check after export from being
        // satisfied by a stale file.
        if (File.Exists(filepath))
          File.Delete(filepath);
      }
      catch
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel,
          MessageBoxButton.OK, MessageBoxImage.Error);
        return;
      }

      // The callback runs with ExternalCommandData supplied by ExecuteInCommandContext; any
      // exception inside, or a missing Export method, yields false.
      bool exportResult = PwdiProjectBrowserCommand.ExecuteInCommandContext((ExternalCommandData commandData, ref string message, ElementSet elements) =>
      {
        try
        {
          object exportData = exportDataTypeConstructor.Invoke(new object[] { commandData.Application.Application, Application.Instance.UIApp.ActiveUIDocument.Document, Application.Instance.UIApp.ActiveUIDocument.ActiveView });
          MethodInfo exportMethod = exportDataType.GetMethod("Export", BindingFlags.Instance | BindingFlags.Public);
          if (null == exportMethod)
            return false;
          // Output goes to the local publishToFolder, with graphics, DGN and iModel XML export
          // turned on and default DWG options.
          SetProperty(exportData, "DestinationFolder", publishToFolder);
          SetProperty(exportData, "DestinationFileName", filename);
          SetProperty(exportData, "IsExportGraphics", true);
          SetProperty(exportData, "IsExportDGN", true);
          SetProperty(exportData, "IsExportIModelXML", true);
          SetProperty(exportData, "DwgCustomOptions", new DWGExportOptions());
          // Export receives null and the progress manager, and its result is cast to bool; a
          // non-bool result throws and is caught as failure.
          return (bool)exportMethod.Invoke(exportData, new object[] { null, progressMan });
        }
        catch
        {
          return false;
        }
      });

      // Success needs all three: a true result, the file present at filepath, and a non-zero
      // length.
      if (!exportResult || !File.Exists(filepath) || new FileInfo(filepath).Length == 0)
      {
        Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel,
          MessageBoxButton.OK, MessageBoxImage.Error);
        return;
      }

      var doc = Application.Instance.ProjectDocument;
      // NeedUpdate is set on this scope object wherever a folder refresh is wanted; the early
      // returns below still leave the block and dispose it.
      using (ProjectFolderUpdated foldermgr = new ProjectFolderUpdated(doc, _folder)
      {
        viewModelGetter = () => { return Application.Instance.ProjectViewModel; }
      })
      {

        // The folder is re-read by Id from the current project; if it no longer exists, only a
        // refresh is requested.
        _folder = doc.Project.GetAllFolders().FirstOrDefault(f => f.Id == _folder.Id);
        if (null != _folder)
        {
          // When the folder is reported updated, the item named like the published file gets the
          // source document path, the view title and, when the document maps to a project item,
          // that item's Id.
          foldermgr.FolderUpdated += (s, folder) =>
          {
            var item = folder.Items.FirstOrDefault(itm => itm.Name == filename);
            if (null != item)
            {
              item.SourceModelDocumentName = Application.Instance.UIApp.ActiveUIDocument.Document.PathName;
              item.SourceModelView = Application.Instance.UIApp.ActiveUIDocument.ActiveView.Title;

              ProjectItem p = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document);
              if (null != p)
                item.SourceModelDocumentId = p.Id;

            }
          };

          string filter = null;
          // One operParams is shared by the Pw and share publishes, so Cancel or Skip in either
          // ends Execute, and its final lastFileOperation decides whether version use is tracked.
          FileOperationDialogParams operParams = new FileOperationDialogParams(FileOperation.CreateVersion, false, true);
          
          if (_folder.IsPwMapped)
          {
            // Cancel or Skip returns before attributes are written or the document is unlocked.
            string pwPath = _folder.PublishFile(filepath, out filter, ref operParams);
            if (operParams.lastFileOperation == FileOperation.Cancel || operParams.lastFileOperation == FileOperation.Skip)
              return;

            if (!string.IsNullOrEmpty(pwPath))
            {
              try
              {
                // A failure to write attributes is only logged; the unlock and refresh still
                // follow.
                RevitUtils.AttributesToDmsDocument(attributes, pwPath, _folder, Dms.Provider.ActiveConnection.Environments);
              }
              catch
              {
                Messages.Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                Dms.Provider.WriteError("Cannot apply the attributed to:" + pwPath);
              }

              // A failed unlock is logged without an error box, and the refresh is still
              // requested.
              if (!Dms.Provider.Document.UnLock(pwPath, true))
                Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, Path.GetFileName(filepath).ToLower()), true);

              foldermgr.NeedUpdate = true;
            }
            else
            {
              // An empty Pw path reports failure and requests no refresh from this branch; the
              // share publish below still runs if the folder is also share-mapped.
              Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel,
                MessageBoxButton.OK, MessageBoxImage.Error);
              Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel_to_pw, Path.GetFileName(filepath).ToLower()), true);
            }
          }

          // A folder mapped to both Pw and a share is published to both, using the same
          // operParams.
          if (_folder.IsProjectShareMapped)
          {
            var result = _folder.PublishFileToShare(filepath, ref operParams);
            if (operParams.lastFileOperation == FileOperation.Cancel || operParams.lastFileOperation == FileOperation.Skip)
              return;
            if (null != result)
              foldermgr.NeedUpdate = true;
            else
            {
              Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel,
                MessageBoxButton.OK, MessageBoxImage.Error);
            }
          }

          // Version use is tracked only when the last file operation is still CreateVersion.
          if (operParams.lastFileOperation == FileOperation.CreateVersion)
            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
        }
        else
        {
          // The folder vanished from the reloaded project, so only a refresh is requested.
          foldermgr.NeedUpdate = true;
        }
      }
    }
  }
}
