/*
 * Exports the active 3D view to an iModel-type file and publishes it into a project folder. The
 * exporter types are found by reflection in Application.Instance.ImprAssembly. Execute checks the
 * project, logs in to a repository-mapped folder, makes sure the local directory exists, resolves
 * the exporter types, and names the file by the folder's rule. It then runs the export inside the
 * command context and rejects a missing or empty result. Inside a ProjectFolderUpdated scope it
 * uploads the file to the repository and/or share, and hooks FolderUpdated so the matching project
 * item records the source document and view.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using ProjectPlugin.Localization;
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Messages;
using SolriLia;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Command that publishes the active 3D view of the current document to one project folder.
    /// </summary>
    public class PublishImpr : ObservableCommand
    {
        /// <summary>
        /// Re-read from the project after the export. When that gives null, only a refresh is
        /// requested.
        /// </summary>
        private ProjectFolder _folder;

        public PublishImpr(ProjectFolder folder)
        {
            _folder = folder;
        }

        /// <summary>
        /// Needs an active 3D view and a folder that has a mapped repository folder.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return Application.Instance.UIApp.ActiveUIDocument != null && Application.Instance.UIApp.ActiveUIDocument.ActiveView != null && Application.Instance.UIApp.ActiveUIDocument.ActiveView.ViewType == ViewType.ThreeD && _folder != null && _folder.MappedRepositoryFolder != null;
        }

        /// <summary>
        /// Sets a public property by name through reflection and does nothing when no such property
        /// exists. A SetValue exception reaches the caller, where the export lambda turns it into
        /// false.
        /// </summary>
        static internal void SetProperty(Object obj, string propertyName, Object value)
        {
            System.Reflection.PropertyInfo pInfo = obj.GetType().GetProperty(propertyName);
            if (pInfo != null) pInfo.SetValue(obj, value, null);
        }

        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                // Repeats the CanExecute conditions, which ignore the argument passed in.
                if (!CanExecute(_folder)) return;

                if (!Application.Instance.ProjectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.PublishImpr_Execute_Publishing_iModel, MessageBoxButton.OK, MessageBoxImage.Error);

                    return;
                }

                string publishToFolder = DmsExtenstions.GetLocalPath(_folder, true);

                // A repository-mapped folder needs a connection; a missing connection or a failed
                // login ends the command without a message.
                if (_folder.IsPwMapped)
                {
                    var odmaid = DmsExtenstions.GetPwFolderOdmaid(_folder);
                    var connection = Dms.Provider.GetConnectionByFolder(odmaid);

                    // Login to the folder
                    if (connection == null || !connection.IsLoggedIn && !connection.Login())
                        return;
                }

                if (String.IsNullOrEmpty(publishToFolder))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.PublishImpr_Execute_Publishing_iModel, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                try
                {
                    if (!Directory.Exists(publishToFolder))
                        Directory.CreateDirectory(publishToFolder);
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Cannot_resolve_the_destination_path, LocalizedStrings.PublishImpr_Execute_Publishing_iModel, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Load IMPR Library
                var progManType = Application.Instance.ImprAssembly.GetType("Revit.DwgDgnConverter.ProgressManager");
                if (progManType == null) return;

                var progManConstructor = progManType.GetConstructor(new Type[] {typeof(string)});
                if (null == progManConstructor) return;
 
                var progressMan = progManConstructor.Invoke(new object[] { LocalizedStrings.PublishImpr_Execute_Publishing_iModel });
                if (null == progressMan) return;

                var exportDataType = Application.Instance.ImprAssembly.GetType("Revit.DwgDgnConverter.ExportData");
                if (null == exportDataType) return;

                var fileExtensionProp = exportDataType.GetProperty("FILE_EXTENSION", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public);
                if (null == fileExtensionProp) return;

                // The first public constructor is used, and the export lambda passes it the
                // application, the document and the active view.
                var exportDataTypeConstructor = exportDataType.GetConstructors().First();

                Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishIMPR, null);

                var attributes = RevitUtils.GetAttributes(Application.Instance.UIApp.ActiveUIDocument.ActiveView.Parameters, false, true);

                // Read from the exporter's static FILE_EXTENSION property.
                string impr3DExtension = fileExtensionProp.GetValue(null) as string;
                // For example, title "Tower" and view "3D: North" give "Tower 3D - North" plus the
                // extension. Dots are replaced before the extension is appended, so only the
                // extension keeps its dot.
                var filename = (Application.Instance.UIApp.ActiveUIDocument.Document.Title + " " + Application.Instance.UIApp.ActiveUIDocument.ActiveView.Title).Replace(":", " -").Replace('.' ,'-') + impr3DExtension;

                var newPath = Path.Combine(publishToFolder, filename);
                newPath = Extenstions.GetNameByRule(_folder, newPath, attributes);
                // Kept in step with the rule-adjusted path, because both the export and the
                // FolderUpdated handler match on this name.
                filename = Path.GetFileName(newPath);
                try
                {
                    // Any old file is deleted first, so the existence and size check after the
                    // export reflects only this export.
                    if (File.Exists(newPath))
                        File.Delete(newPath);
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Builds the exporter and sets destination, graphics, DGN, XML and DWG options.
                // Export is called with null and the progress manager. Any exception, or a missing
                // Export method, gives false.
                bool result = PwdiProjectBrowserCommand.ExecuteInCommandContext((Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements) =>
                {
                    try
                    {
                        var o = exportDataTypeConstructor.Invoke(new object[] { commandData.Application.Application, Application.Instance.UIApp.ActiveUIDocument.Document, Application.Instance.UIApp.ActiveUIDocument.ActiveView });
                        var methodExport = exportDataType.GetMethod("Export", System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);
                        if (null == methodExport)
                            return false;

                        SetProperty(o, "DestinationFolder", publishToFolder);
                        SetProperty(o, "DestinationFileName", filename);
                        SetProperty(o, "IsExportGraphics", true);
                        SetProperty(o, "IsExportDGN", true);
                        SetProperty(o, "IsExportIModelXML", true);
                        SetProperty(o, "DwgCustomOptions", new DWGExportOptions());

                        return (bool)methodExport.Invoke(o, new object[] { null, progressMan });
                    }
                    catch
                    {
                        return false;
                    }
                });

                // The export also counts as failed when the file is missing or has zero length.
                if (!result || !File.Exists(newPath) || new FileInfo(newPath).Length == 0)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                ProjectDocument doc = Application.Instance.ProjectDocument;
                var folderUpdated = new ProjectFolderUpdated(doc, _folder)
                {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                };

                using (folderUpdated)
                {
                    _folder = doc.Project.GetAllFolders().FirstOrDefault(f => f.Id == _folder.Id);
                    if (null != _folder)
                    {
                        // Finds the folder item whose Name equals filename and records the source
                        // document path and view title on it. The source id is set when the
                        // document is itself a project item.
                        EventHandler<ProjectFolder> FolderUpdated = (s, folder) =>
                        {
                            ProjectItem itm = folder.Items.FirstOrDefault(itm2 => itm2.Name == filename);
                            if (null != itm)
                            {
                                itm.SourceModelDocumentName = Application.Instance.UIApp.ActiveUIDocument.Document.PathName;
                                itm.SourceModelView = Application.Instance.UIApp.ActiveUIDocument.ActiveView.Title;
                                ProjectItem src = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document);
                                if (null != src)
                                    itm.SourceModelDocumentId = src.Id;
                            }
                        };
                        folderUpdated.FolderUpdated += FolderUpdated;

                        // A new dialogParams instance is used for this file's uploads.
                        FileOperationDialogParams dialogParams = new FileOperationDialogParams(FileOperation.PublishNew, false, true);

                        if (_folder.IsPwMapped)
                        {
                            string odmaid;
                            var url = DmsExtenstions.PublishFile(_folder, newPath, out odmaid, ref dialogParams);

                            // Cancel or Unknown ends the command. The using block still disposes
                            // folderUpdated.
                            if (dialogParams.lastFileOperation == FileOperation.Cancel || dialogParams.lastFileOperation == FileOperation.Unknown)
                                return;

                            // On success, attributes are written, the repository document is
                            // unlocked, and a refresh is requested.
                            if (!string.IsNullOrEmpty(url))
                            {
                                RevitUtils.AttributesToDmsDocument(attributes, url, _folder, Dms.Provider.ActiveConnection.Environments);

                                Dms.Provider.Document.UnLock(url, true);

                                folderUpdated.NeedUpdate = true;
                            }
                            else
                                Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel, MessageBoxButton.OK, MessageBoxImage.Error);
                        }

                        if (_folder.IsProjectShareMapped)
                        {
                            // A null result that is not a cancel counts as a failure, and a
                            // message is shown.
                            var folderItem = DmsExtenstions.PublishFileToShare(_folder, newPath, ref dialogParams);

                            if (dialogParams.lastFileOperation == FileOperation.Cancel || dialogParams.lastFileOperation == FileOperation.Unknown)
                                return;

                            if (folderItem != null)
                                folderUpdated.NeedUpdate = true;
                            else
                                Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel, MessageBoxButton.OK, MessageBoxImage.Error);
                        }

                        // Tracked when the last upload, which is the share upload if there is one,
                        // ended as PublishNew.
                        if(dialogParams.lastFileOperation == FileOperation.PublishNew)
                        {
                            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                        }
                    }
                    else
                    {
                        folderUpdated.NeedUpdate = true;
                    }
                }
            }
        }
    }
}
