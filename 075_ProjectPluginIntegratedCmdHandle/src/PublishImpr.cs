/*
 * Exports the active 3D view to a file through types looked up by reflection in
 * `Application.Instance.ImprAssembly`, then publishes that file to the repository the target
 * folder is mapped to. `Execute` runs in a fixed order. It checks the preconditions and the login,
 * prepares the local output folder, resolves the export types and builds the file name. It then
 * deletes any old file, runs the export inside a command context, and verifies that a non-empty
 * file was written. Only after that does it publish to the PW-mapped and/or ProjectShare-mapped
 * destination. A `ProjectFolderUpdated` object writes source-model details onto the published item
 * when the folder update fires, and it is disposed on every exit path after its creation.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Editors;
using ZalteRenPresentation.Messages;
using ZalteRenPresentation.Misc;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class PublishImpr : ObservableCommand
    {
        /// <summary>
        /// Target folder. `Execute` replaces it with the instance of the same Id found in the
        /// project's current folder list, or with null if none matches, which makes later
        /// `CanExecute` calls return false.
        /// </summary>
        private ProjectFolder _folder;

        public PublishImpr(ProjectFolder folder)
        {
            _folder = folder;
        }

        /// <summary>
        /// Enabled only when there is an active document whose active view is a 3D view and the
        /// folder has a mapped repository folder; the parameter is ignored.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return Application.Instance.UIApp.ActiveUIDocument != null && Application.Instance.UIApp.ActiveUIDocument.ActiveView != null && Application.Instance.UIApp.ActiveUIDocument.ActiveView.ViewType == Autodesk.Revit.DB.ViewType.ThreeD && _folder != null && _folder.MappedRepositoryFolder != null;
        }

        /// <summary>
        /// Sets a public property by name through reflection and does nothing when no such property
        /// exists, so a missing property on the export object is skipped rather than failing the
        /// export.
        /// </summary>
        internal static void SetProperty(object obj, string propertyName, object value)
        {
            var prop = obj.GetType().GetProperty(propertyName);
            if (prop != null)
            {
                prop.SetValue(obj, value, null);
            }
        }

        public override void Execute( object parameter )
        {
            using ( new ScopesLogger() )
            {
                // Rechecked here because `Execute` may be invoked without a prior `CanExecute`
                // call.
                if ( !CanExecute( _folder ) ) {
                    return;
                }

                if ( !Application.Instance.ProjectDocument.Document.Exists )
                {
                    Ump.Provider.MsgBox( LocalizedStrings.ProjectIsDeleted, LocalizedStrings.PublishImpr_Execute_Publishing_iModel );
                    return;
                }

                string publishToFolder = _folder.GetLocalPath(true);

                // For a PW-mapped folder the folder's connection must be usable: the method
                // returns without a message if there is no connection, or if the connection is not
                // logged in and `Login()` returns false.
                if ( _folder.IsPwMapped )
                {
                    string folderi = _folder.GetPwFolderOdmaid();
                    var connectioni = Dms.Provider.GetConnectionByFolder(folderi);
                    if (connectioni == null || !connectioni.IsLoggedIn && !connectioni.Login())
                    {
                        return;
                    }
                }

                if ( string.IsNullOrEmpty( publishToFolder ) ) {
                    Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.PublishImpr_Execute_Publishing_iModel);
                    return;
                }

                try
                {
                    // Any failure while checking or creating the output directory shows a message
                    // and aborts before anything is exported.
                    if (!Directory.Exists(publishToFolder))
                    {
                        Directory.CreateDirectory(publishToFolder);
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Cannot_resolve_the_destination_path,
                        LocalizedStrings.PublishImpr_Execute_Publishing_iModel);
                    return;
                }
                    
                // Each reflective lookup that fails ends the command silently, without a message
                // to the user.
                var progressManType = Application.Instance.ImprAssembly.GetType( "Revit.DwgDgnConverter.ProgressManager" );
                if ( progressManType == null )
                {
                    return;
                }

                var constructorInfo = progressManType.GetConstructor( new Type[] { typeof( string ) } );
                if ( null == constructorInfo )
                {
                    return;
                }

                var progressMan = constructorInfo.Invoke( new object[] { LocalizedStrings.PublishImpr_Execute_Publishing_iModel } );
                if ( null == progressMan )
                {
                    return;
                }

                var exportDataType = Application.Instance.ImprAssembly.GetType( "Revit.DwgDgnConverter.ExportData" );
                if ( null == exportDataType )
                {
                    return;
                }

                // The exporter's public static `FILE_EXTENSION` value supplies the extension
                // appended to the generated file name.
                var property = exportDataType.GetProperty( "FILE_EXTENSION", BindingFlags.Static | BindingFlags.Public ); ;
                if ( null == property )
                {
                    return;
                }

                // The first public constructor is taken; it is later invoked with the application,
                // the active document and the active view, so it must accept exactly those three
                // arguments.
                var exportDataTypeConstructor = exportDataType.GetConstructors().First();

                // Usage is tracked before the export runs, so failed exports are counted too.
                Application.Instance.TrackFeatureUsage( FeatureTrackingIds.PublishIMPR, null );

                // Attributes read from the active view's parameters feed the naming rule below
                // and, for PW folders, are written onto the published document.
                var attributes =
                    RevitUtils.GetAttributes(Application.Instance.UIApp.ActiveUIDocument.ActiveView.Parameters, false,
                        true);


                string extention = property.GetValue( null ) as string;
                // Example: document title "Tower" and view "Level 1: East v1.2" give "Tower Level
                // 1 - East v1-2" plus the extension; dots are replaced before the extension is
                // appended, so the extension keeps its dot.
                string filename = ( Application.Instance.UIApp.ActiveUIDocument.Document.Title + ' ' + Application.Instance.UIApp.ActiveUIDocument.ActiveView.Title ).Replace( ":", " -" ).Replace( '.', '-') + extention;
                string pathName = Path.Combine( publishToFolder, filename );
                // The naming rule may rewrite the path, so the file name is re-derived from the
                // final path and both the exporter and the later item lookup use that name.
                pathName = Extenstions.GetNameByRule(_folder, pathName, attributes);
                filename = Path.GetFileName(pathName);

                try
                {
                    // A previous file is removed so the existence and size check after the export
                    // reflects only this run; if it cannot be deleted the command aborts.
                    if ( File.Exists( pathName ) )
                    {
                        File.Delete( pathName );
                    }
                }
                catch
                {
                    Ump.Provider.MsgBox( LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel );
                    return;
                }
                
                // The export must run inside the command context that supplies
                // `ExternalCommandData`; a missing `Export` method or any exception inside the
                // lambda yields false.
                bool result = HiddenCommand.ExecuteInCommandContext((Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements) =>
                {
                    try
                    {
                        var exportData =
                            exportDataTypeConstructor.Invoke(new object[]
                            {
                                commandData.Application.Application,
                                Application.Instance.UIApp.ActiveUIDocument.Document,
                                Application.Instance.UIApp.ActiveUIDocument.ActiveView
                            });

                        var exportMethod = exportDataType.GetMethod("Export",
                            BindingFlags.Instance | BindingFlags.Public);
                        if (null == exportMethod)
                        {
                            return false;
                        }

                        SetProperty(exportData, "DestinationFolder", publishToFolder);
                        SetProperty(exportData, "DestinationFileName", filename);
                        SetProperty(exportData, "IsExportGraphics", true);
                        SetProperty(exportData, "IsExportDGN", true);
                        SetProperty(exportData, "IsExportIModelXML", true);
                        // Destination, file name, output flags and default DWG options are set by
                        // name; any of these properties that does not exist is skipped by
                        // `SetProperty`.
                        SetProperty(exportData, "DwgCustomOptions", new Autodesk.Revit.DB.DWGExportOptions());
                    
                        // `Export` receives null and the progress manager, and its return value
                        // must be a bool or the cast throws, which the catch turns into false.
                        object[] parameters = new object[] {null, progressMan};
                        return (bool) (exportMethod.Invoke(exportData, parameters));

                    }
                    catch
                    {
                        return false;
                    }
                    
                });

                // Success needs a true result and a non-empty file at exactly the path computed
                // above.
                if (!result || !File.Exists(pathName) || new FileInfo(pathName).Length == 0  )
                {
                    Ump.Provider.MsgBox( LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel, LocalizedStrings.PublishImpr_Execute_Publish_iModel );
                    return;
                }

                var mainDoc = Application.Instance.ProjectDocument;
                // Created before the publish; `NeedUpdate` is set on successful publishes or when
                // the folder is no longer found, and the `finally` block disposes it even on the
                // early returns below.
                var folderUpdate = new ProjectFolderUpdated(mainDoc, _folder)
                {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                };
                try
                {
                    // The folder is looked up again by Id in the project's current folder list,
                    // and the command proceeds with the instance found there.
                    _folder = mainDoc.Project.GetAllFolders().FirstOrDefault(f => f.Id == _folder.Id);
                    if (_folder != null)
                    {
                        folderUpdate.FolderUpdated += (s, folder) =>
                        {
                            // File names are compared with exact, case-sensitive equality, so the
                            // item is found only if the repository kept the name unchanged.
                            var renderItem = folder.Items.FirstOrDefault(itm => itm.Name == filename);
                            if (renderItem != null)
                            {
                                renderItem.SourceModelDocumentName = Application.Instance.UIApp.ActiveUIDocument.Document.PathName;
                                renderItem.SourceModelView = Application.Instance.UIApp.ActiveUIDocument.ActiveView.Title;

                                var modelDocumentItem = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
                                if (modelDocumentItem != null)
                                {
                                    renderItem.SourceModelDocumentId = modelDocumentItem.Id;
                                }
                            }
                        };

                        // One options object is shared by the PW and share publishes; its
                        // `lastFileOperation` decides the early exits and the versioning usage
                        // tracking.
                        var op = new FileOperationDialogParams(FileOperation.CheckInWithVersioningOption, false, true);
                        if (_folder.IsPwMapped)
                        {
                            string dmsId;
                            string newFileName = _folder.PublishFile(pathName, out dmsId, ref op);
                            // A cancel or exception returns at once; the `finally` still disposes
                            // `folderUpdate`, but this branch has not set `NeedUpdate`.
                            if (op.lastFileOperation == FileOperation.Cancel || op.lastFileOperation == FileOperation.Exception)
                            {
                                return;
                            }

                            if (!string.IsNullOrEmpty(newFileName))
                            {
                                try
                                {
                                    // A failure to write attributes is only logged, and the
                                    // document is still unlocked afterwards; an unlock failure is
                                    // logged with the lower-cased file name.
                                    RevitUtils.AttributesToDmsDocument(attributes, newFileName, _folder,
                                        Dms.Provider.ActiveConnection.Environments);
                                }
                                catch
                                {
                                    Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes);
                                    Dms.Provider.WriteError("Cannot apply the attributed to:" + newFileName);
                                }
                                if (!Dms.Provider.Document.UnLock(newFileName))
                                {
                                    Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError,
                                        Path.GetFileName(pathName).ToLower()));
                                }
                                folderUpdate.NeedUpdate = true;
                            }
                            else
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel,
                                    LocalizedStrings.PublishImpr_Execute_Publish_iModel);
                                Ump.Provider.WriteError(string.Format(
                                    LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel_to_pw,
                                    Path.GetFileName(pathName).ToLower()));
                            }
                        }
                        // Not an else branch: a folder mapped to both PW and ProjectShare is
                        // published to both, and the same options object is passed on.
                        if (_folder.IsProjectShareMapped)
                        {
                            var projectFile = _folder.PublishFileToShare(pathName, ref op); 
                            if (op.lastFileOperation == FileOperation.Cancel || op.lastFileOperation == FileOperation.Exception)
                            {
                                return;
                            }
                            if (null != projectFile)
                            {
                                folderUpdate.NeedUpdate = true;
                            }
                            else
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.PublishImpr_Execute_Failed_to_publish_iModel,
                                    LocalizedStrings.PublishImpr_Execute_Publish_iModel);
                            }
                        }
                        // Versioning usage is tracked only if the operation left in `op` after the
                        // publishes is `CheckInWithVersioningOption`.
                        if (op.lastFileOperation == FileOperation.CheckInWithVersioningOption)
                        {
                            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
                        }
                    }
                    else
                    {
                        folderUpdate.NeedUpdate = true;
                    }
                }
                finally
                {
                    folderUpdate.Dispose();
                }
            }
        }
    }
}
