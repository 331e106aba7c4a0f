/*
 * Links markup files by pointing the dialog of the built-in ID_MARKUPS_LOAD command at the project
 * item's path. MarkupHook recognizes that dialog by its file-name combo and writes only the file
 * name into it, because there are no extra options to apply.
 */
using ProjectPlugin.Revit2015;
using ProjectPlugin.Utils;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRen.Model.LockDetector;
using System;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachMarkupCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".dwfx.dwf";

        public AttachMarkupCommand(ProjectItem projectItem) : base(projectItem)
        {
            RevitCommandId = "ID_MARKUPS_LOAD";
        }

        protected override IHook GetHook()
        {
            return new MarkupHook { FileName = GetItemPath(false) };
        }

        public class MarkupHook : AttachHookBase
        {
            /// <summary>
            /// Nothing is written here; for markup files only the file name is set.
            /// </summary>
            protected override void ApplyParameters(IntPtr hwnd)
            {
            }

            protected override void ApplyFileName(IntPtr hwnd)
            {
                using (new ScopesLogger())
                {
                    var hFileName = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(hFileName, FileName);
                    Win32.SendMessage(hFileName, 0x0102, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                // Any window that has a child with the file-name combo id counts as the markup
                // dialog.
                var fileComboBox = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                return fileComboBox != IntPtr.Zero;
            }
        }
    }
}
