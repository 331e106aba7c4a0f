/*
 * Imports a document-management item's local file into the active Revit document, and picks the
 * route from the file's lowercased extension. Raster images and PDFs are placed directly through
 * the Revit API, in one transaction inside a command context. CAD and gbXML files instead post
 * Revit's own import command, while a window hook that holds the item path handles the dialog that
 * command opens. The hooks and the disabled classic integration last only around the synchronous
 * message send.
 */
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using System;
using System.Collections.Generic;
using System.Linq;
using ProjectPlugin.Utils;
using System.IO;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{ 
    internal class ImportCadCommand : ObservableCommand
    {
        /// <summary>
        /// Every extension list is lowercase with a leading dot, which matches the form Execute
        /// builds with Path.GetExtension and TryToLower.
        /// </summary>
        public static readonly IReadOnlyList<string> SupportedImgExt =
            new ReadOnlyCollection<string>(new string[]{ ".jpg", ".png", ".pdf", ".jpeg", ".tif", ".bmp" }.ToList());

        public static readonly string SupportedGbXMLExt = ".xml";
        public static readonly IReadOnlyList<string> SupportedCadExt = 
            new ReadOnlyCollection<string>(new string[]{ ".dwg", ".dxf", ".dgn", ".sat", ".skp", ".3dm" }.ToList());

        /// <summary>
        /// Union drops duplicates; the three sources share none, so this list holds 13 entries.
        /// </summary>
        public static readonly IReadOnlyList<string> SupportedExt = 
            new ReadOnlyCollection<string>(SupportedCadExt.Union(SupportedImgExt).Union(new[] { SupportedGbXMLExt }).ToList());

        public ImportCadCommand(ProjectItem projectItem)
        {
            _projectItem = projectItem;            
        }

        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                var path = _projectItem.GetLocalPath(true);
                // GetLocalPath(true) gives the file copy that every later step uses; an empty
                // result stops the command with a message naming the item.
                if (string.IsNullOrEmpty(path))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.ImportCadCommand_Execute_Cannot_resolve_document_path, _projectItem.Name), 
                        LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // For "Plan.PNG" this gives ".png", which selects the image branch; ".rvt" matches
                // neither branch, so the command ends without a message.
                var ext = Path.GetExtension(path)?.TryToLower();
                if (string.IsNullOrEmpty(ext))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ImportCadCommand_Execute_Incorrect_document_type, 
                        LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Usage is recorded before the branch is chosen, so it is counted for any
                // non-empty extension, including ones that no branch handles.
                Application.Instance.TrackFeatureUsage(FeatureTrackingIds.Import, null);

                var uiDoc = Application.Instance.UIApp.ActiveUIDocument;
                var doc = uiDoc.Document;
                if (SupportedImgExt.Contains(ext))
                {
                    // The lambda returns true only after the image instance exists and the
                    // transaction is committed. A null instance rolls back and a caught exception
                    // is logged; both give false and the error message below.
                    var import = PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                    {
                        try
                        {
                            using (var trans = new Transaction(doc, "PWDI Import"))
                            {
                                trans.Start();
                                // ImageTypeOptions reads the file at path; ImagePlacementOptions
                                // is left at its defaults for placement in the active view.
                                var imgType = ImageType.Create(doc, new ImageTypeOptions(path));
                                if (ImageInstance.Create(doc, uiDoc.ActiveView, imgType.Id, new ImagePlacementOptions()) != null)
                                {
                                    trans.Commit();
                                    uiDoc.RefreshActiveView2();
                                    return true;
                                }

                                trans.RollBack();
                            }
                        }
                        catch(Exception ex)
                        {
                            Dms.Provider.WriteError(ex.Message);
                        }

                        return false;
                    });
                    if (!import)
                        Ump.Provider.MsgBox(LocalizedStrings.CannotImportDoc, LocalizedStrings.ImportCadCommand_Execute_Import,
                        MessageBoxButton.OK, MessageBoxImage.Error);                    
                }
                else if(SupportedCadExt.Contains(ext) || string.Equals(ext, SupportedGbXMLExt))
                {
                    using (new ClassicIntegration.Disable())
                    {
                        // GetItemPath repeats the path and extension checks and shows its own
                        // messages; GetHook calls it again to fill the hook's FileName.
                        if (string.IsNullOrEmpty(GetItemPath()))
                            return;

                        // The hook must be installed before the message is sent. SendMessage
                        // returns only after Revit's window has processed the command, so the
                        // import dialog is shown and handled while the hook is active.
                        using (new WinHooks(GetHook(string.Equals(ext, SupportedGbXMLExt))))
                        {
                            // gbXML files post ImportGBXML and every other extension that reaches
                            // here posts ImportCAD; the WM_COMMAND wParam carries that command's
                            // numeric id.
                            var cmd = RevitCommandId.LookupPostableCommandId(string.Equals(ext, SupportedGbXMLExt) ? PostableCommand.ImportGBXML : PostableCommand.ImportCAD);
                            Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(cmd.Id), IntPtr.Zero);
                        }
                    }
                }
            }
        }

        public override bool CanExecute(object parameter)
        {            
            // Image placement needs ActiveUIDocument.ActiveView, so the command is unavailable
            // without a project item, an open UI document or an active view.
            if (_projectItem == null || Application.Instance.UIApp.ActiveUIDocument == null || Application.Instance.UIApp.ActiveUIDocument.ActiveView == null)
                return false;            

            return true;
        }

        /// <summary>
        /// Returns the local path, or an empty string after showing an error; a path with no
        /// extension is rejected as an incorrect document type.
        /// </summary>
        protected string GetItemPath(bool errorsVisibleForUser = false)
        {
            var path = _projectItem.GetLocalPath(true);
            if (string.IsNullOrEmpty(path))
            {
                Ump.Provider.MsgBox(string.Format(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Cannot_resolve_document_path, _projectItem.Name),
                    LocalizedStrings.ImportCadCommand_Execute_Import, MessageBoxButton.OK, MessageBoxImage.Error);
                return "";
            }

            if (string.IsNullOrEmpty(Path.GetExtension(path)))
            {
                Ump.Provider.MsgBox(LocalizedStrings.AttachLinkCommandBase_GetItemPath_Incorrect_document_type, LocalizedStrings.ImportCadCommand_Execute_Import,
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return "";
            }

            return path;
        }

        /// <summary>
        /// gbXML import uses a generic file-open dialog hook and CAD import uses ImportCadHook
        /// below; both receive the same resolved path as FileName.
        /// </summary>
        protected IHook GetHook(bool isGBXML = false)
        {
            if (!isGBXML)
            {
                return new ImportCadHook()
                {
                    FileName = GetItemPath()
                };
            }
            else
            {
                return new FileOpenDlgHook()
                {
                    FileName = GetItemPath()
                };
            }
        }
                
        private readonly ProjectItem _projectItem;

        #region private classes

        /// <summary>
        /// Reuses the attach-CAD hook with base(false) and widens the set of windows it treats as
        /// the import dialog.
        /// </summary>
        class ImportCadHook : AttachCadCommand.CadHook
        {
            protected const int CadImportHookHandler_ImportAsCatCombo = 0x1193;
            protected const int CadImportHookHandler_ImportAsCatGenModelsIdx = 0x1C;
            public ImportCadHook()
                : base(false)
            {
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                // A window counts as the import dialog if the base hook recognizes it or if it has
                // a child control with id 0x1193.
                return base.RecognizeWindow(hwnd) || Win32.GetDlgItem(hwnd, CadImportHookHandler_ImportAsCatCombo) != IntPtr.Zero;
            }
        }
        #endregion
    }
}
