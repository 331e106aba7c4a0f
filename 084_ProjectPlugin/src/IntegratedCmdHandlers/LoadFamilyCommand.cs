/*
 * Loads a project item as a Revit family by sending the command id in LoadFamilyCmd to Revit's
 * main window while a FileNameHook supplies the item's local path. First it scans the item's
 * parent folder for entries that have a document, whose names start with the item's file name and
 * end in ".txt". It resolves each one's local path and logs each one it gets. Usage tracking comes
 * after that scan and before the command is sent.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Mime;
using System.Windows;
using DmsApi;
using PwdiProject;
using PwdiProjectPresentation;
using ProjectPlugin.Utils;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class LoadFamilyCommand : ObservableCommand
    {
        private const int LoadFamilyCmd = 32984;

        private readonly ProjectItem _projectItem;

        public LoadFamilyCommand( ProjectItem projectItem ) : base( null, null, null, 0 )
        {
            _projectItem = projectItem;
        }

        public override void Execute( object parameter )
        {
            using(new ScopesLogger())
            {
                string localPath = _projectItem.GetLocalPath( true );
                if ( string.IsNullOrEmpty( localPath ) )
                {
                    // ReSharper disable once LocalizableElement
                    Ump.Provider.MsgBox( string.Format( LocalizedStrings.LoadFamilyCommand_Execute_Cannot_resolve_document_path, _projectItem.Name ), LocalizedStrings.LoadFamilyCommand_Execute_Load_family, MessageBoxButton.OK, MessageBoxImage.Hand );
                    return;
                }

                // For example, "C:\w\Door.rfa" gives prefix "door", which matches sibling items
                // such as "Door notes.txt" without regard to case; the family item itself ends in
                // ".rfa" and is not matched.
                string prefix = Path.GetFileNameWithoutExtension( localPath ).ToLower();
                var attachedFiles = from itm in _projectItem.ParentFolder.Items where itm.Document != null && itm.Name.StartsWith( prefix, StringComparison.InvariantCultureIgnoreCase ) && itm.Name.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase) select itm;

                foreach(var attach in attachedFiles)
                {
                    // Only matches whose local path resolves to a non-empty string are logged; the
                    // others are passed over silently.
                    var attachPath = PwdiProjectPresentation.DmsExtenstions.GetLocalPath(attach, true);
                    if ( !string.IsNullOrEmpty(attachPath) )
                        ((DmsApi.Interfaces.ILogger)Dms.Provider).WriteInfo("Related textual is copied out:" + attachPath);
                }

                Application.Instance.TrackFeatureUsage( FeatureTrackingIds.LoadRFA );

                // The hook is told to select the family's local path, with delayed handling and
                // without hiding the window; it stays installed only until the synchronous
                // SendMessage returns.
                var hook = new FileNameHook( 13006, false, true ) { FileNameToSelect = localPath, Delayed = true, MakeInvisible = false };
                using ( new WinHooks( hook ) )
                using ( new ClassicIntegration.Disable() )
                    Win32.SendMessage( Application.MainWindow, Win32.WM_COMMAND, (IntPtr)LoadFamilyCmd, IntPtr.Zero );
            }
        }

        public override bool CanExecute( object parameter )
        {
            // Loading needs an open document with an active view as well as an item.
            if ( Application.Instance.UIApp.ActiveUIDocument == null || Application.Instance.UIApp.ActiveUIDocument.ActiveView == null )
                return false;

            return _projectItem != null;
        }
    }
}
