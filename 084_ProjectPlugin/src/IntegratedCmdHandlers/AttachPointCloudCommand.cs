/*
 * Links point cloud files through the built-in ID_POINT_CLOUD command, giving PointCloudHook the
 * project item's path. The hook recognizes the dialog by its positioning combo. GetParameters
 * shows AttachReferenceWindow with only the position settings, and ApplyFileName and
 * ApplyParameters write the file name and the chosen positioning back into the native dialog.
 */
using ProjectPlugin.Utils;
using ProjectPlugin.Revit2015;
using ZalteRen;
using ZalteRenPresentation;
using System;
using ZalteRen.Model.LockDetector;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachPointCloudCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".rcp.rcs";

        public AttachPointCloudCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_POINT_CLOUD";
        }

        protected override IHook GetHook()
        {
            return new PointCloudHook { FileName = GetItemPath(false) };
        }

        public class PointCloudHook : AttachHookBase
        {
            /// <summary>
            /// This is the same control id as the CAD dialog's positioning combo.
            /// </summary>
            private const int PointCloud_Positioning_ComboBox = 0x32D8;

            protected override void ApplyParameters(IntPtr hwnd)
            {
                var hPositioningCmb = Win32.GetDlgItem(hwnd, PointCloud_Positioning_ComboBox);

                // Because only ShowAutoCenterBySharedCoords is set, AllPositioning is
                // CenterToCenter, OriginToOrigin and SharedCoord, so indices 0 to 2 pick the combo
                // item.
                Win32.SetComboBoxItem(hwnd, hPositioningCmb,
                    AttachReferenceVm.AllPositioning.IndexOf(AttachReferenceVm.Positioning),
                    PointCloud_Positioning_ComboBox);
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
                var posComboBox = Win32.GetDlgItem(hwnd, PointCloud_Positioning_ComboBox);
                return posComboBox != IntPtr.Zero;
            }

            protected override bool? GetParameters(IntPtr hwnd)
            {
                // Unlike the CAD hook, nothing is read from the native dialog first, and FileName
                // is passed on even when it is null.
                AttachReferenceVm = new AttachReferenceVm
                {
                    ShowPositionSettings = true,
                    FileName = FileName,
                    ShowAutoCenterBySharedCoords = true
                };

                var result = new AttachReferenceWindow {AttachReferenceVm = AttachReferenceVm}.ShowDialog();
                return result == true;
            }
        }
    }
}
