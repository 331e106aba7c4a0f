/*
 * Links a Revit model from a project item by running Revit's ID_RVTDOC_LINK command. RvtHook
 * recognises the link dialog by its positioning combo box and shows an AttachReferenceWindow to
 * collect placement settings. If the user confirms, it fills in the file name, selects the
 * positioning entry and, for workshared documents, posts the workset choice. Cancelling the window
 * cancels Revit's dialog.
 */
using System;
using ProjectPlugin.Utils;
using PwdiProject;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachRvtCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".rvt";

        public AttachRvtCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_RVTDOC_LINK";
        }

        protected override IHook GetHook()
        {
            return new RvtHook { FileName = GetItemPath() };
        }

        public class RvtHook : AttachHookBase
        {
            private const int FileRVTRefHookHandler_Positioning_ComboBox = 13016;

            protected override void ApplyParameters(IntPtr hwnd)
            {
                const uint WmChar = 0x0102;
                const uint WmCommand = 0x0111;

                Win32.SendMessage(Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox), WmChar, new IntPtr(32), IntPtr.Zero);

                var positioningComboBox = Win32.GetDlgItem(hwnd, FileRVTRefHookHandler_Positioning_ComboBox);
                // The AttachPosition value is cast directly to a list index, so the enum's order
                // must match the order of entries in the dialog's positioning list.
                Win32.SetComboBoxItem(hwnd, positioningComboBox, (int)AttachReferenceVm.AttachPosition,
                    FileRVTRefHookHandler_Positioning_ComboBox);

                // The workset option is set only when the active document is workshared, posting
                // the Specify or All command id according to the user's choice.
                if (AttachReferenceVm.ShowWorkset)
                    Win32.PostMessage(hwnd, WmCommand,
                        new IntPtr(AttachReferenceVm.SpecifyWorkset ? FileOpenHookHandler_WorkSet_Specify : FileOpenHookHandler_WorkSet_All), IntPtr.Zero);
            }

            protected override void ApplyFileName(IntPtr hwnd)
            {
                const uint WmChar = 0x0102;

                using (new ScopesLogger())
                {
                    var fileComboBox = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(fileComboBox, FileName);
                    Win32.SendMessage(fileComboBox, WmChar, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                return Win32.GetDlgItem(hwnd, FileRVTRefHookHandler_Positioning_ComboBox) != IntPtr.Zero;
            }

            /// <summary>
            /// ShowWorkset follows whether the active document is workshared. The method returns
            /// false, which cancels the dialog, whenever ShowDialog returns false or null, and
            /// never returns null, so a confirmed dialog always gets its parameters applied.
            /// </summary>
            protected override bool? GetParameters(IntPtr hwnd)
            {
                AttachReferenceVm = new AttachReferenceVm
                {
                    ShowManualPositionSettings = true,
                    ShowManualBasePointPositionSetting = true,
                    ShowProjectBaseSettings = true,
                    ShowPositionSettings = true,
                    ShowAutoCenterBySharedCoords = true,
                    ShowWorkset = Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared,
                    FileName = FileName
                };

                var attachRefWindow = new AttachReferenceWindow
                {
                    AttachReferenceVm = AttachReferenceVm
                };

                return attachRefWindow.ShowDialog() == true;
            }
        }
    }
}
