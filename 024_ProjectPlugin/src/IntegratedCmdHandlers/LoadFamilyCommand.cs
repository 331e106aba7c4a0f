/*
 * Loads the item's local file into the active Revit project as a family. It sends Revit's main
 * window a WM_COMMAND with a fixed command id, while a file-name hook selects that path in the
 * dialog that appears. Before that, sibling text files whose names start with the file's base name
 * are fetched to local copies and logged.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Load Family command
    /// </summary>
    public class LoadFamilyCommand : ObservableCommand
    {
        const int LoadFamilyCmd = 0x80D8;

        /// <summary>
        /// LoadFamilyCommand's constructor. Constructs new instance of LoadFamilyCommand class
        /// </summary>
        /// <param name="projectItem">Current project item</param>
        public LoadFamilyCommand(ProjectItem projectItem)
        {
            _projectItem = projectItem;
        }

        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                var path = _projectItem.GetLocalPath(true);
                if (string.IsNullOrEmpty(path))
                {
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.LoadFamilyCommand_Execute_Cannot_resolve_document_path, _projectItem.Name), LocalizedStrings.LoadFamilyCommand_Execute_Load_family,
                        MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // For "Door.rfa" the prefix is "door"; because matching ignores case, "Door.txt"
                // and "DOOR_Types.txt" qualify, while "Door.rfa" and items without a Document are
                // skipped.
                var prefix = Path.GetFileNameWithoutExtension(path).ToLower();
                foreach(var txtItem in _projectItem.ParentFolder.Items.Where(itm => itm.Document != null && itm.Name.StartsWith(prefix, StringComparison.InvariantCultureIgnoreCase) && itm.Name.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase)))
                {
                    // Fetching the local copy is the whole effect here; the resulting path is only
                    // logged.
                    var localPath = txtItem.GetLocalPath(true);
                    if (!string.IsNullOrEmpty(localPath))
                    {
                        Dms.Provider.WriteInfo("Related textual is copied out:" + localPath);
                    }
                }               

                Application.Instance.TrackFeatureUsage(FeatureTrackingIds.LoadRFA, null);

                // The hook gets the family path as the file to select; its constructor arguments
                // are passed through as given.
                var fileNameHook = new FileNameHook(13006, false, true)
                {
                    FileNameToSelect = path,
                    Delayed = true,
                    MakeInvisible = false
                };
                // Both scopes wrap the synchronous SendMessage, so the hook is active while the
                // load dialog is open and is removed once the command returns.
                using (new WinHooks(fileNameHook))
                using (new ClassicIntegration.Disable())
                {
                    Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(LoadFamilyCmd), IntPtr.Zero);
                }
            }
        }

        public override bool CanExecute(object parameter)
        {
            // Loading is offered only in a project document with an active view; family documents
            // are excluded.
            if (Application.Instance.UIApp.ActiveUIDocument == null ||
                Application.Instance.UIApp.ActiveUIDocument.ActiveView == null || Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument)
            {
                return false;
            }
            
            return _projectItem != null;
        }

        private readonly ProjectItem _projectItem;
    }
}
