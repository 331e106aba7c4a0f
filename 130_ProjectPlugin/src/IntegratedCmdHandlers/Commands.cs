/*
 * Drives the host's file-attach commands for CAD links, markups and point clouds by taking over
 * the host's attach dialog and filling it from a plugin dialog. Each command sets a host command
 * id and returns a hook that carries the item's file path. The hook recognizes the host dialog by
 * a control id, shows an AttachReferenceWindow through GetParameters to collect options into an
 * AttachReferenceVm, and then writes the file name and those options into the host controls. The
 * CAD hook does this in its own window procedure on the first 0x127 message and then posts the OK
 * command, so the host dialog closes without user input.
 */
using System;
using System.Windows.Forms;
using ZalteRenPresentation.Utils;
using PropertySupport = ZalteRenPresentation.PropertySupport;
using PropertyObservable = ZalteRenPresentation.PropertyObservable;
using Win32 = ProjectPlugin.Utils.Win32;
using ScopesLogger = ZalteRenPresentation.ScopesLogger;
using ProjectItem = ZalteRen.ProjectItem;
using Attachment = ZalteRen.Attachment;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachCadCommand : AttachLinkCommandBase
    {
        #region Constructor
        public AttachCadCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_FILE_CADFORMAT_LINK";
        }
        #endregion

        protected override IHook GetHook()
        {
            return new CadHook { FileName = GetItemPath() };
        }

        public const string SupportedExt = ".dwg.dxf.dgn.sat.skp.";

        public class CadHook : AttachHookBase
        {
            #region Private members
            /// <summary>
            /// Control ids inside the host's CAD link dialog. GetDlgItem looks each one up by id on
            /// the dialog handle.
            /// </summary>
            protected const int CadReferenceAttachHookHandler_LinkChk = 2518;
            protected const int CadReferenceAttachHookHandler_PlaceAtCombo = 2366;
            protected const int CadReferenceAttachHookHandler_PositioningCombo = 13016;
            protected const int CadReferenceAttachHookHandler_LayersCombo = 2391;     // Cad - layers
            protected const int CadReferenceAttachHookHandler_ColorsCombo = 3188;     // Cad - colors
            protected const int CadReferenceAttachHookHandler_UnitCombo = 2364;
            protected const int CadReferenceAttachHookHandler_CustomTxtBox = 2365;
            protected const int CadReferenceAttachHookHandler_OrientToViewChk = 2519;
            protected const int CadReferenceAttachHookHandler_CurrentViewOnlyChk = 2272;
            protected const int CadReferenceAttachHookHandler_CorrectLinesOffAxisChk = 4115;

            /// <summary>
            /// Set on the first 0x127 message, so the plugin dialog is shown once per hook even if
            /// the host sends that message again.
            /// </summary>
            private bool _processed;
            #endregion
         
            #region Overrides
            protected override void ApplyParameters(IntPtr hwnd)
            {
                var linkBtn = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                var linkChk = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_LinkChk);
                var placeAt = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo);
                var positioning = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PositioningCombo);
                var layers = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_LayersCombo);
                var colors = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_ColorsCombo);
                var units = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_UnitCombo);
                var orientToView = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_OrientToViewChk);
                var currentViewOnly = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CurrentViewOnlyChk);
                var customRatioText = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CustomTxtBox);
                var correctLinesOffAxis = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CorrectLinesOffAxisChk);
                // The link box is always ticked, whatever the plugin dialog chose.
                Win32.SetCheckBoxState(linkChk, true);
                var shiftedPosition = (int) AttachReferenceVm.AttachPosition;
                // Enum values above 2 are sent one lower, so for example 4 selects combo index 3.
                // Values 0 to 2 pass through unchanged.
                if (shiftedPosition > 2) --shiftedPosition; // Manual - Base Point
                Win32.SetComboBoxItem(hwnd, positioning, shiftedPosition, CadReferenceAttachHookHandler_PositioningCombo, -1);
                Win32.SetComboBoxItem(hwnd, colors, (int) AttachReferenceVm.Colors, CadReferenceAttachHookHandler_ColorsCombo, -1);
                Win32.SetComboBoxItem(hwnd, layers, (int) AttachReferenceVm.Layers, CadReferenceAttachHookHandler_LayersCombo, -1);
                Win32.SetComboBoxItem(hwnd, units, (int) AttachReferenceVm.Units, CadReferenceAttachHookHandler_UnitCombo, -1);
                // List.IndexOf gives -1 when the chosen text is not among the items read from the
                // host combo, and that -1 is passed on as the index.
                Win32.SetComboBoxItem(hwnd, placeAt, AttachReferenceVm.AvailablePlaceAt.IndexOf(AttachReferenceVm.PlaceAt), CadReferenceAttachHookHandler_PlaceAtCombo, -1);
                // The ratio text is written only for the custom-factor unit. For any other unit
                // the host field keeps its own value.
                if (AttachReferenceVm.Units == AttachUnits.Custom_factor) Win32.SetWindowText(customRatioText, AttachReferenceVm.CustomRatio);
                Win32.SetCheckBoxState(orientToView, AttachReferenceVm.OrientToView);
                Win32.SetCheckBoxState(currentViewOnly, AttachReferenceVm.CurrentViewOnly);
                Win32.SetCheckBoxState(correctLinesOffAxis, AttachReferenceVm.CorrectLinesOffAxis);
            }
            /// <summary>
            /// Sets the file field's text and then, right after, sends that field message 0x102
            /// with 32 as its argument.
            /// </summary>
            protected override void ApplyFileName(IntPtr hwnd)
            {
                using (new ScopesLogger())
                {
                    var linkBtn = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(linkBtn, FileName);
                    Win32.SendMessage(linkBtn, 0x102, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                return Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo) != IntPtr.Zero;
            }

            /// <summary>
            /// Replaces the dialog's window procedure. Every message, whether handled here or not,
            /// is passed on to the base procedure.
            /// </summary>
            public override IntPtr NewWndProc(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam)
            {
                switch (msg)
                {
                    case 0x127:
                        if (!_processed)
                        {
                            _processed = true;
                            // Blocks while the plugin dialog is open. The result is only ever true
                            // or false, because the override below turns a null from ShowDialog
                            // into false.
                            var retVal = GetParameters(hwnd);
                            // On false, the host dialog receives command 2 at once through
                            // SendMessage, and nothing is written into it.
                            if (retVal == false)
                            {
                                // Cancel
                                Win32.SendMessage(hwnd, 0x111, new IntPtr(2), IntPtr.Zero);
                                return base.NewWndProc(hwnd, msg, wParam, lParam);
                            }

                            // The file name goes in before the options. The OK command is posted
                            // rather than sent, so the host handles it after this message has
                            // returned.
                            ApplyFileName(hwnd);

                            if (retVal == true && null != AttachReferenceVm) ApplyParameters(hwnd);
                            // OK
                            Win32.PostMessage(hwnd, 0x111, new IntPtr(1), IntPtr.Zero);
                        }
                        break;
                }
                return base.NewWndProc(hwnd, msg, wParam, lParam);
            }
      
            public override void ProcessWindow(IntPtr hwnd)
            {

                // Only a window whose place-at combo exists is taken over. WinHook is unhooked
                // first, and then Attach is called with the handle.
                if (RecognizeWindow(hwnd))
                {
                    if (null != WinHook) WinHook.UnHook();
                    Attach(hwnd);
                }
            }

            protected override bool? GetParameters(IntPtr hwnd)
            {
                var placeAtEnabled = true;
                var placeAt = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo);

                // If the host has the place-at combo disabled, it is enabled only while its items
                // and text are read. It is disabled again before the plugin dialog opens.
                if (Win32.IsWindowEnabled(placeAt) == false)
                {
                    placeAtEnabled = false;
                    Win32.EnableWindow(placeAt, true);
                }

                // A new view model is created on each run. Its Show flags and seed values are set
                // here, before the window binds to it.
                AttachReferenceVm = new AttachReferenceVm
                {
                    ShowManualPositionSettings = true,
                    ShowPlacementSettings = true,
                    ShowPositionSettings = true,
                    ShowAutoCenterBySharedCoords = true,
                    FileName = FileName,
                    AvailablePlaceAt = Win32.GetComboBoxItems(placeAt),
                    PlaceAt = Win32.GetWindowText(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo), 260),
                    CurrentViewOnly = Win32.GetCheckBoxState(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CurrentViewOnlyChk)),
                    CorrectLinesOffAxis = Win32.GetCheckBoxState(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CorrectLinesOffAxisChk))
                };

                if (!placeAtEnabled) Win32.EnableWindow(placeAt, false);
                var attachDialog = new AttachReferenceWindow { AttachReferenceVm = AttachReferenceVm };
                var retVal = attachDialog.ShowDialog();
                // Closing the dialog without OK yields false, and a null result is treated the
                // same way.
                return retVal.HasValue && retVal.Value;
            }

            #endregion
        }
    }

    public class AttachMarkupCommand : AttachLinkCommandBase
    {
        public AttachMarkupCommand(ProjectItem projectItem) : base(projectItem)
        {
            RevitCommandId = "ID_MARKUPS_LOAD";
        }

        protected override IHook GetHook()
        {
            return new MarkupHook { FileName = GetItemPath() };
        }

        public const string SupportedExt = ".dwfx.dwf";

        public class MarkupHook : AttachHookBase
        {
            /// <summary>
            /// For markups nothing is written beyond the file name.
            /// </summary>
            protected override void ApplyParameters(IntPtr hwnd)
            {
            }

            protected override void ApplyFileName(IntPtr hwnd)
            {
                using (new ScopesLogger())
                {
                    var linkBtn = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(linkBtn, FileName);
                    Win32.SendMessage(linkBtn, 0x102, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                // Recognized by the file field id alone, unlike the CAD and point-cloud hooks,
                // which check dialog-specific controls.
                return Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox) != IntPtr.Zero;
            }
        }
    }

    public class AttachPointCloudCommand : AttachLinkCommandBase
    {
        public AttachPointCloudCommand(ProjectItem projectItem)
            : base(projectItem)
        {
            RevitCommandId = "ID_POINT_CLOUD";
        }

        protected override IHook GetHook()
        {
            return new PointCloudHook { FileName = GetItemPath() };
        }

        public const string SupportedExt = ".rcp.rcs";

        public class PointCloudHook : AttachHookBase
        {
            /// <summary>
            /// Same id as the CAD hook's positioning combo.
            /// </summary>
            private const int PointCloud_Positioning_ComboBox = 13016;

            protected override void ApplyParameters(IntPtr hwnd)
            {
                var positioning = Win32.GetDlgItem(hwnd, PointCloud_Positioning_ComboBox);
                // The enum value is used directly as the combo index, without the shift that the
                // CAD hook applies to values above 2.
                Win32.SetComboBoxItem(hwnd, positioning, (int) AttachReferenceVm.AttachPosition,
                    PointCloud_Positioning_ComboBox, -1);
            }

            protected override void ApplyFileName(IntPtr hwnd)
            {
                using (new ScopesLogger())
                {
                    var linkBtn = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(linkBtn, FileName);
                    Win32.SendMessage(linkBtn, 0x102, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                return Win32.GetDlgItem(hwnd, PointCloud_Positioning_ComboBox) != IntPtr.Zero;
            }

            protected override bool? GetParameters(IntPtr hwnd)
            {
                // Only the position-related flags are set, and ApplyParameters writes back
                // AttachPosition alone.
                AttachReferenceVm = new AttachReferenceVm {ShowPositionSettings = true, FileName = FileName, ShowAutoCenterBySharedCoords = true};
                var attachDialog = new AttachReferenceWindow { AttachReferenceVm = AttachReferenceVm };
                var retVal = attachDialog.ShowDialog();
                return retVal.HasValue && retVal.Value;
            }
        }
    }
}
