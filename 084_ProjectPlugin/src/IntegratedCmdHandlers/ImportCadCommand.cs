/*
 * Imports a project item's file into the active Revit document, choosing the route by file
 * extension. Both routes begin by resolving the item's local path and a lowercased extension.
 * Image files are imported inside a Revit transaction. That transaction is wrapped in a delegate
 * and run through PwdiProjectBrowserCommand.ExecuteInCommandContext, so it executes within an
 * external command. CAD files instead trigger Revit's Import CAD command with a WM_COMMAND
 * message. While it runs, an ImportCadHook built by GetHook is installed with the file name from
 * GetItemPath. An extension in neither list ends Execute without any action or message.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DmsApi.Persistent;
using PwdiProject;
using PwdiProjectPresentation;
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Messages;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Implements importing of DWG into active document
    /// </summary>
    public class ImportCadCommand: ObservableCommand
    {
        /// <summary>
        /// Hook for the import dialog, built with base argument false, that also accepts dialogs
        /// the base hook would not recognize, as long as they carry the control named by
        /// CadImportHookHandler_ImportAsCatCombo.
        /// </summary>
        public class ImportCadHook : AttachCadCommand.CadHook
        {
            #region construction

            public ImportCadHook() : base( false )
            {
            }

            #endregion

            #region overrides

            protected const int CadImportHookHandler_ImportAsCatCombo = 4499;
            protected const int CadImportHookHandler_ImportAsCatGenModelsIdx = 28;

            protected override void ApplyParameters( IntPtr hWnd )
            {
                base.ApplyParameters( hWnd );
            }

            protected override bool? GetParameters( IntPtr hwnd )
            {
                return base.GetParameters( hwnd );
            }

            protected override bool RecognizeWindow( IntPtr hwnd )
            {
                // A window matches when the base rule accepts it or when it has a child control
                // with id CadImportHookHandler_ImportAsCatCombo; GetDlgItem yields IntPtr.Zero
                // when no such child exists.
                return base.RecognizeWindow( hwnd ) || Win32.GetDlgItem( hwnd, CadImportHookHandler_ImportAsCatCombo ) != IntPtr.Zero;
            }

            #endregion
        }

        #region static fields

        /// <summary>
        /// Entries carry the leading dot and are lowercase, because Execute compares them against
        /// the lowercased result of Path.GetExtension.
        /// </summary>
        public static readonly IReadOnlyList<string> SupportedImgExt = new ReadOnlyCollection<string>( new[] { ".jpg", ".png", ".gif", ".jpeg", ".tif", ".bmp" }.ToList() );
        public static readonly IReadOnlyList<string> SupportedCadExt = new ReadOnlyCollection<string>( new[] { ".dwg", ".dxf", ".dgn", ".sat", ".skp" }.ToList() );
        /// <summary>
        /// Union of the CAD and image lists, CAD entries first, with any duplicates dropped.
        /// </summary>
        public static readonly IReadOnlyList<string> SupportedExt = new ReadOnlyCollection<string>( SupportedCadExt.Union( SupportedImgExt ).ToList() );

        #endregion

        #region fields

        /// <summary>
        /// Item whose file is imported; when it is null, CanExecute returns false, so Execute is
        /// not offered.
        /// </summary>
        private readonly ProjectItem _projectItem;

        #endregion

        #region construction

        public ImportCadCommand( ProjectItem projectItem ) : base( null, null, null, 0 )
        {
            _projectItem = projectItem;
        }

        #endregion

        #region overrides

        /// <summary>
        /// Performs main logic
        /// </summary>
        /// <param name="parameter"> not used </param>
        public override void Execute( object parameter )
        {
            using(new ScopesLogger())
            {
                // Assigned only on the image route; the CAD route drives Revit's own command
                // instead.
                PwdiProjectBrowserCommand.ActionToExecuteInCommand importOrCatch = null;

                // A null or empty path stops the import with a message that names the item.
                string localPath = _projectItem.GetLocalPath( true );

                if ( String.IsNullOrEmpty( localPath ) )
                {
                    Ump.Provider.MsgBox( String.Format( LocalizedStrings.ImportCadCommand_Execute_Cannot_resolve_document_path, _projectItem.Name ), LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );
                    return;
                }

                // Lowercasing lets, for example, "Plan.DWG" give ".dwg" and match SupportedCadExt;
                // a file without an extension gives an empty string and is rejected next.
                string localPathExt = Path.GetExtension( localPath ).TryToLower();

                if ( String.IsNullOrEmpty( localPathExt ) )
                {
                    Ump.Provider.MsgBox( LocalizedStrings.ImportCadCommand_Execute_Incorrect_document_type, LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );
                    return;
                }

                // Usage is recorded once the path and extension checks pass, even if the extension
                // later turns out to be in neither list.
                Application.Instance.TrackFeatureUsage( FeatureTrackingIds.Import );

                UIDocument uiDoc = Application.Instance.UIApp.ActiveUIDocument;
                Document doc = uiDoc.Document;

                // Image route: the lambda below does not run here but inside
                // PwdiProjectBrowserCommand.Execute, triggered by ExecuteInCommandContext.
                if ( SupportedImgExt.Contains( localPathExt ) )
                {
                    //предварительная настройка импорта
                    importOrCatch =
                        () =>
                        {
                            // Any exception is logged and the lambda falls through to return
                            // false, so the user sees the CannotImportDoc message instead of an
                            // unhandled error.
                            try //если что-то пойдет не так, то не должны упасть
                            {
                                using ( Transaction trans = new Transaction( doc, @"PWDI Import" ) )
                                {
                                    trans.Start();

                                    bool createdSuccessfully = false;
                                    Element importedInstance; //ссылка на изображение будет элементом данной переменной

                                    // The image is placed in the view that was active when Execute
                                    // ran; when Import reports false, the transaction is rolled
                                    // back so no partial change is kept.
                                    createdSuccessfully = doc.Import( localPath, new ImageImportOptions(), uiDoc.ActiveView, out importedInstance );

                                    if ( createdSuccessfully )
                                    {
                                        trans.Commit();
                                        // The view is refreshed only after the commit, so the new
                                        // image appears at once.
                                        RevitUtils.RefreshActiveView2( uiDoc );
                                        return true;
                                    }
                                    else
                                        trans.RollBack();
                                }
                            }
                            catch ( Exception e )
                            {
                                ((DmsApi.Interfaces.ILogger)Dms.Provider).WriteError( e.Message ); //выбрасывать сообщение об ошибке выбрасывающей транзакции смысла нет, так как в обработке все равно возбуждается полностью свое исключение
                            }

                            return false;
                        };

                    // The boolean comes back from the lambda through ActionResult; false covers
                    // both a failed import and a caught exception.
                    bool imported = PwdiProjectBrowserCommand.ExecuteInCommandContext( importOrCatch );
                    if ( !imported )
                        Ump.Provider.MsgBox( LocalizedStrings.CannotImportDoc, LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );
                }
                else if ( SupportedCadExt.Contains( localPathExt ) )
                {
                    // CAD route: classic integration stays disabled and the hook stays installed
                    // only until SendMessage returns, then both are disposed in reverse order.
                    // GetHook runs first, so any path message from GetItemPath appears before
                    // Revit's command starts.
                    using ( new ClassicIntegration.Disable() )
                    using ( new WinHooks( GetHook() ) )
                    {
                        // The postable command's numeric id becomes the WM_COMMAND wParam sent to
                        // Revit's main window.
                        RevitCommandId command = RevitCommandId.LookupPostableCommandId( PostableCommand.ImportCAD );
                        Win32.SendMessage( Application.MainWindow, Win32.WM_COMMAND, new IntPtr( command.Id ), IntPtr.Zero );
                    }
                }
            }
        }

        /// <summary>
        /// Determines if command may be executed
        /// </summary>
        /// <returns></returns>
        public override bool CanExecute( object parameter )
        {
            // Requires an item, an open document and an active view, because images are imported
            // into the active view.
            return _projectItem != null && Application.Instance.UIApp.ActiveUIDocument != null && Application.Instance.UIApp.ActiveUIDocument.ActiveView != null;
        }

        /// <summary>
        /// Gets local path of ProjectItem. Throws exception is action cannot be performed
        /// </summary>
        /// <param name="errorsVisibleForUser"></param>
        protected string GetItemPath( bool errorsVisibleForUser = false )
        {
            // Unlike Execute, this checks the raw extension and also requires the parent folder to
            // use a mapped local folder; each failed check shows a message and returns an empty
            // string.
            string localPath = _projectItem.GetLocalPath( true );
            if ( String.IsNullOrEmpty( localPath ) )
            {
                Ump.Provider.MsgBox( String.Format( LocalizedStrings.AttachLinkCommandBase_GetItemPath_Cannot_resolve_document_path, _projectItem.Name ), LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );
                return "";
            }

            string localPathExt = Path.GetExtension( localPath );

            if ( string.IsNullOrEmpty( localPathExt ) )
            {
                Ump.Provider.MsgBox( LocalizedStrings.AttachLinkCommandBase_GetItemPath_Incorrect_document_type, LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );
                return "";
            }

            if ( !_projectItem.ParentFolder.UsesMappedLocalFolder || string.IsNullOrEmpty( _projectItem.ParentFolder.MappedLocalFolder ) )
            {
                Ump.Provider.MsgBox( LocalizedStrings.AttachLinkCommandBase_GetItemPath_Project_item_is_not_mapped_to_local_folder, LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );
                return "";
            }

            bool isMapped;
            // Auto-mount is requested; isMapped is not examined, only whether the returned path is
            // empty.
            string mappedPath = Application.Instance.ProjectDocument.GetMappedPath( _projectItem, autoMount: true, isMapped: out isMapped, errorsVisibleForUser: errorsVisibleForUser );

            // An empty mapped path is reported but still returned, so the hook then gets an empty
            // FileName.
            if ( string.IsNullOrEmpty( mappedPath ) )
                Ump.Provider.MsgBox( LocalizedStrings.AttachCadCommand_GetItemPath_Cannot_resolve_document_mapped_path, LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Hand );

            return mappedPath;
        }

        protected IHook GetHook()
        {
            return new ImportCadHook(){ FileName = GetItemPath() };
        }

        #endregion
    }
}
