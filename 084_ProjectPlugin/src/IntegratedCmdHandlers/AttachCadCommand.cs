/*
 * Drives Revit's CAD link dialog for a project item so the user does not fill it in by hand.
 * GetHook gives a CadHook the item's path. ProcessWindow waits for a window that has the placement
 * combo, releases the window hook and attaches. The first 0x0127 message that reaches NewWndProc
 * then runs the sequence once. GetParameters reads the dialog's current state into an
 * AttachReferenceVm and shows AttachReferenceWindow; on acceptance ApplyFileName and
 * ApplyParameters write the file name and the choices back into the native controls, and command 1
 * is posted to the dialog, while a declined window gets command 2 instead.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using ProjectPlugin.Revit2015;
using ProjectPlugin.Utils;
using ZalteRen;
using ZalteRenPresentation;
using System.IO;
using System.Linq;
using ZalteRen.Model.LockDetector;
using System;
using Autodesk.Revit.ApplicationServices;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AttachCadCommand : AttachLinkCommandBase
    {
        public const string SupportedExt = ".dwg.dxf.dgn.sat.skp";

        public AttachCadCommand(ProjectItem projectItem) : base(projectItem)
        {
            // Names the built-in Revit command that the base class works with for CAD files.
            RevitCommandId = "ID_FILE_CADFORMAT_LINK";
        }

        protected override IHook GetHook()
        {
            // GetItemPath(false) supplies the path written into the dialog; if FileName ends up
            // null, GetParameters returns false and the dialog is sent command 2.
            return new CadHook { FileName = GetItemPath(false) };
        }

        public class CadHook : AttachHookBase
        {
            /// <summary>
            /// Child control ids passed to GetDlgItem to reach the CAD dialog's controls; an id the
            /// window lacks yields a zero handle, which RecognizeWindow relies on for the placement
            /// combo.
            /// </summary>
            protected const int CadReferenceAttachHookHandler_LinkChk = 0x9D6;
            protected const int CadReferenceAttachHookHandler_PlaceAtCombo = 0x93E;
            protected const int CadReferenceAttachHookHandler_PositioningCombo = 0x32D8;
            protected const int CadReferenceAttachHookHandler_LayersCombo = 0x957;
            protected const int CadReferenceAttachHookHandler_ColorsCombo = 0xC74;
            protected const int CadReferenceAttachHookHandler_UnitCombo = 0x93C;
            protected const int CadReferenceAttachHookHandler_CustomTxtBox = 0x93D;
            protected const int CadReferenceAttachHookHandler_OrientToViewChk = 0x9D7;
            protected const int CadReferenceAttachHookHandler_CurrentViewOnlyChk = 0x8E0;
            protected const int CadReferenceAttachHookHandler_CorrectLinesOffAxisChk = 0x1013;
            /// <summary>
            /// True through the public constructor; the protected one lets a derived hook pass
            /// false, which unticks the link checkbox and drops the shared-coordinates position
            /// from AllPositioning.
            /// </summary>
            protected readonly bool _IsLink;
            /// <summary>
            /// Makes the parameter step run once per hook, even if message 0x0127 reaches
            /// NewWndProc again.
            /// </summary>
            private bool _processed;

            public CadHook() : this(true)
            {
            }

            protected CadHook(bool isLink)
            {
                _IsLink = isLink;
            }

            protected override void ApplyParameters(IntPtr hWnd)
            {
                var hFileName = Win32.GetDlgItem(hWnd, FileHookHandler_ComboBox);
                var hLink = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_LinkChk);
                var hPlaceAt = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_PlaceAtCombo);
                var hPositioningCmb = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_PositioningCombo);
                var hLayersCmb = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_LayersCombo);
                var hColorsCmb = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_ColorsCombo);
                var hUnitCmb = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_UnitCombo);
                var hOrientToView = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_OrientToViewChk);
                var hCurrentViewOnly = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_CurrentViewOnlyChk);
                var hCustomVal = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_CustomTxtBox);
                var hCorrectLinesOffAxis = Win32.GetDlgItem(hWnd, CadReferenceAttachHookHandler_CorrectLinesOffAxisChk);

                // The link checkbox follows the hook's mode, not any value chosen in the view
                // model.
                Win32.SetCheckBoxState(hLink, _IsLink);

                // Positioning is selected by its index in AllPositioning, so that list's order
                // must match the native combo. With the flags set in GetParameters and _IsLink
                // true, the list is CenterToCenter, OriginToOrigin, SharedCoord, Manual_Origin,
                // Manual_BasePoint, Manual_Center, so Manual_Center selects item 5.
                Win32.SetComboBoxItem(hWnd, hPositioningCmb,
                    AttachReferenceVm.AllPositioning.IndexOf(AttachReferenceVm.Positioning),
                    CadReferenceAttachHookHandler_PositioningCombo);

                // Colors, layers and units are selected by the enum's integer value, so each
                // enum's member order must match the item order of its native combo.
                Win32.SetComboBoxItem(hWnd, hColorsCmb, (int)AttachReferenceVm.Colors,
                    CadReferenceAttachHookHandler_ColorsCombo);

                Win32.SetComboBoxItem(hWnd, hLayersCmb, (int)AttachReferenceVm.Layers,
                    CadReferenceAttachHookHandler_LayersCombo);

                Win32.SetComboBoxItem(hWnd, hUnitCmb, (int)AttachReferenceVm.Units,
                    CadReferenceAttachHookHandler_UnitCombo);

                // AvailablePlaceAt was read from this same combo in GetParameters, so the chosen
                // entry's index maps straight back to its item.
                Win32.SetComboBoxItem(hWnd, hPlaceAt, AttachReferenceVm.AvailablePlaceAt.IndexOf(AttachReferenceVm.PlaceAt),
                    CadReferenceAttachHookHandler_PlaceAtCombo);

                // The factor text is written only when Custom_factor is chosen; otherwise the box
                // keeps whatever text it had.
                if (AttachReferenceVm.Units == AttachUnits.Custom_factor)
                    Win32.SetWindowText(hCustomVal, AttachReferenceVm.CustomRatio);

                Win32.SetCheckBoxState(hOrientToView, AttachReferenceVm.OrientToView);
                Win32.SetCheckBoxState(hCurrentViewOnly, AttachReferenceVm.CurrentViewOnly);
                Win32.SetCheckBoxState(hCorrectLinesOffAxis, AttachReferenceVm.CorrectLinesOffAxis);
            }

            protected override void ApplyFileName(IntPtr hwnd)
            {
                using (new ScopesLogger())
                {
                    var hFileName = Win32.GetDlgItem(hwnd, FileHookHandler_ComboBox);
                    Win32.SetWindowText(hFileName, FileName);
                    // The text is set first, and then message 0x0102 with wParam 32 is sent
                    // synchronously to the same combo, so the control has handled it before
                    // ApplyFileName returns.
                    Win32.SendMessage(hFileName, 0x0102, new IntPtr(32), IntPtr.Zero);
                }
            }

            protected override bool RecognizeWindow(IntPtr hwnd)
            {
                // A CAD dialog is told apart by its placement combo, since GetDlgItem returns zero
                // when the window has no child with that id.
                var hPlaceAt = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo);
                return hPlaceAt != IntPtr.Zero;
            }

            public override IntPtr NewWndProc(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam)
            {
                // _processed is set before any work, so a 0x0127 that arrives while the WPF window
                // is open or while the controls are being set passes straight to the base handler.
                if (0x0127 == msg && !_processed)
                {
                    _processed = true;

                    var ok = GetParameters(hwnd);

                    // A false result (no file name, or the WPF window not accepted) sends command
                    // 2 synchronously and leaves the controls untouched.
                    if (ok == false)
                    {
                        Win32.SendMessage(hwnd, Win32.WM_COMMAND, new IntPtr(2), IntPtr.Zero);
                        return base.NewWndProc(hwnd, msg, wParam, lParam);
                    }

                    ApplyFileName(hwnd);

                    // A null result passes the cancel check, so the file name is still written but
                    // ApplyParameters is skipped.
                    if (ok == true && null != AttachReferenceVm)
                        ApplyParameters(hwnd);

                    // Command 1 is posted rather than sent, so it is handled only after this
                    // message has gone on through base.NewWndProc.
                    Win32.PostMessage(hwnd, Win32.WM_COMMAND, new IntPtr(1), IntPtr.Zero);
                }
                return base.NewWndProc(hwnd, msg, wParam, lParam);
            }

            public override void ProcessWindow(IntPtr hwnd)
            {
                // WinHook may be null; when it is set, it is released before Attach is called on
                // the recognized window.
                if (RecognizeWindow(hwnd))
                {
                    if (null != WinHook)
                        WinHook.UnHook();
                    Attach(hwnd);
                }
            }

            protected override bool? GetParameters(IntPtr hwnd)
            {
                // With no file name there is nothing to attach, and the caller then cancels the
                // dialog.
                if (null == FileName)
                    return false;

                // A disabled placement combo is enabled for the reads below and disabled again
                // afterwards; resetPlaceAt records whether it started enabled and becomes
                // EnablePlaceAt.
                var resetPlaceAt = true;
                var hPlaceAt = Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo);
                if (!Win32.IsWindowEnabled(hPlaceAt))
                {
                    resetPlaceAt = false;
                    Win32.EnableWindow(hPlaceAt, true);
                }

                var fileExt = Path.GetExtension(FileName);
                var hFileExt = Win32.GetDlgItem(hwnd, FileHookHandler_ExtComboBox);
                var cmbArr = Win32.GetComboBoxItems(hFileExt);
                // The file-type item is found by an ordinal substring test on the extension. For
                // plan.dxf, the first item containing ".dxf" is selected; if no item contains it,
                // the selection is left alone.
                var value = cmbArr.FirstOrDefault(s => s.Contains(fileExt));
                if (null != value)
                    Win32.SetComboBoxItem2(hwnd, hFileExt, cmbArr.IndexOf(value), FileHookHandler_ExtComboBox);

                // Snapshots the dialog: the PlaceAt items and text, the checkbox states and which
                // controls are enabled. OrientToView and off-axis correction count as enabled only
                // when they are also visible, and Colors is always reset to Preserve.
                AttachReferenceVm = new AttachReferenceVm
                {
                    ShowManualPositionSettings = true,
                    ShowManualBasePointPositionSetting = true,
                    ShowPlacementSettings = true,
                    ShowPositionSettings = true,
                    ShowAutoCenterBySharedCoords = _IsLink,
                    FileName = FileName,
                    IsLink = _IsLink,
                    AvailablePlaceAt = Win32.GetComboBoxItems(hPlaceAt),
                    PlaceAt = Win32.GetWindowText(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PlaceAtCombo), 0x104),
                    Colors = AttachColors.Preserve,
                    CurrentViewOnly = Win32.GetCheckBoxState(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CurrentViewOnlyChk)),
                    CorrectLinesOffAxis = Win32.GetCheckBoxState(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CorrectLinesOffAxisChk)),
                    EnablePlaceAt = resetPlaceAt,
                    EnableColors = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_ColorsCombo)),
                    EnableLayers = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_LayersCombo)),
                    EnableUnits = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_UnitCombo)),
                    EnablePositioning = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_PositioningCombo)),
                    EnableOrientToView = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_OrientToViewChk)) && Win32.IsWindowVisible(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_OrientToViewChk)),
                    EnableCorrectLinesOffAxis = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CorrectLinesOffAxisChk)) && Win32.IsWindowVisible(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CorrectLinesOffAxisChk)),
                    EnableCurrentViewOnly = Win32.IsWindowEnabled(Win32.GetDlgItem(hwnd, CadReferenceAttachHookHandler_CurrentViewOnlyChk))
                };

                if (!resetPlaceAt)
                    Win32.EnableWindow(hPlaceAt, false);

                // ShowDialog returns true only when OK sets DialogResult; closing any other way
                // gives false, so this method never returns null.
                var result = new AttachReferenceWindow { AttachReferenceVm = AttachReferenceVm }.ShowDialog();
                return result == true;
            }
        }
    }
}
