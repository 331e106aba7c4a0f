/*
 * Mirrors the options of a native attach dialog into a WPF window and then copies the user's
 * choices back into the native controls. SetAttachOptions looks up each child control by ID and
 * keeps the handles in static fields. SetupSettingsWindow reads each control's label, enabled and
 * visible state, combo items, selection and check state into a new view model. The view model is
 * shown in an AttachReferenceWindow owned by the parent handle. Only when that window returns true
 * does SetupNativeDialog push the edited values back, using the same static handles. The order is
 * lookup, read, show, write, and each call overwrites the shared state of the previous one.
 */
using System;
using System.IO;
using ProjectWise.Integrations.Common.Utils;
using ProjectWise.Integrations.Common.Utils.Revit;

namespace ProjectWise.Integrations.Common.UI
{
    public class AttachOptionsDialog
    {
        #region Constants

        /// <summary>
        /// Child control IDs in the native dialog, each resolved with GetDlgItem; an ID the dialog
        /// lacks yields IntPtr.Zero, and the matching section in SetupSettingsWindow is then
        /// skipped.
        /// </summary>
        private const int FileNameLabel = 13008;
        private const int CurrentViewOnlyChk = 2272;
        private const int ColorsLabel = 2571;
        private const int ColorsCombo = 3188;
        private const int LayersLabel = 2574;
        private const int LayersCombo = 2391;
        private const int UnitsLabel = 2572;
        private const int UnitsCombo = 2364;
        private const int CustomUnitTxtBox = 2365;
        private const int PositionsLabel = 13015;
        private const int PositionsCombo = 13016;
        private const int PlacesLabel = 2569;
        private const int PlacesCombo = 2366;
        private const int OrientToViewChk = 2519;
        private const int CorrectLinesOffAxisChk = 4115;
        private const int CategoriesLabel = 4500;
        private const int CategoriesCombo = 4499;
        private const int ImportFormItLevelsChk = 4607;
        /// <summary>
        /// Command IDs sent to the native dialog as the WM_COMMAND wParam to pick between all
        /// worksets and a specified workset.
        /// </summary>
        private const int AllWorkSetsCmd = 3193;
        private const int SpecifyWorkSetCmd = 3181;
        /// <summary>
        /// Resource string IDs looked up in RevitRes, not read from the dialog, because the
        /// worksets choice is not among the controls read above.
        /// </summary>
        private const int WorksetsResourceID = 9937;
        private const int AllWorksetsResourceID = 8256;
        private const int SpecifyWorksetResourceID = 8258;

        /// <summary>
        /// Library name passed to GetNativeResourceString for the three workset labels.
        /// </summary>
        private const string RevitRes = "revitres.dll";

        #endregion

        #region Fields

        /// <summary>
        /// Handles are static so SetupNativeDialog can reach the controls that SetAttachOptions
        /// resolved; each call overwrites them, so they belong to the most recent dialog.
        /// </summary>
        private static IntPtr _fileNameLabel;
        private static IntPtr _currentViewOnlyChk;
        private static IntPtr _colorsLabel;
        private static IntPtr _colorsCombo;
        private static IntPtr _layersLabel;
        private static IntPtr _layersCombo;
        private static IntPtr _unitsLabel;
        private static IntPtr _unitsCombo;
        private static IntPtr _customUnitTxtBox;
        private static IntPtr _positionsLabel;
        private static IntPtr _positionsCombo;
        private static IntPtr _placesLabel;
        private static IntPtr _placesCombo;
        private static IntPtr _orientToViewChk;
        private static IntPtr _correctLinesOffAxisChk;
        private static IntPtr _categoriesLabel;
        private static IntPtr _categoriesCombo;
        private static IntPtr _importFormItLevelsChk;

        /// <summary>
        /// Created anew per call, filled by SetupSettingsWindow, edited through the window's
        /// DataContext, then read by SetupNativeDialog.
        /// </summary>
        private static AttachReferenceVm _attachReferenceVm;

        /// <summary>
        /// Native dialog handle, used for title and button text reads and as the target of
        /// SetComboBoxItem and WM_COMMAND.
        /// </summary>
        private static IntPtr _dialogWindow;

        #endregion

        #region Public Methods
        /// <summary>
        /// Returns false when the window is closed any way but OK, and the native controls then
        /// keep their original values; returns true after the choices have been written back. The
        /// native dialog itself is neither closed nor confirmed here.
        /// </summary>
        public static bool SetAttachOptions(IntPtr parentWindow, IntPtr dialogWindow, string filePath)
        {
            _dialogWindow = dialogWindow;

            _fileNameLabel = Win32.GetDlgItem(dialogWindow, FileNameLabel);
            _currentViewOnlyChk = Win32.GetDlgItem(dialogWindow, CurrentViewOnlyChk);
            _colorsLabel = Win32.GetDlgItem(dialogWindow, ColorsLabel);
            _colorsCombo = Win32.GetDlgItem(dialogWindow, ColorsCombo);
            _layersLabel = Win32.GetDlgItem(dialogWindow, LayersLabel);
            _layersCombo = Win32.GetDlgItem(dialogWindow, LayersCombo);
            _unitsLabel = Win32.GetDlgItem(dialogWindow, UnitsLabel);
            _unitsCombo = Win32.GetDlgItem(dialogWindow, UnitsCombo);
            _customUnitTxtBox = Win32.GetDlgItem(dialogWindow, CustomUnitTxtBox);
            _positionsLabel = Win32.GetDlgItem(dialogWindow, PositionsLabel);
            _positionsCombo = Win32.GetDlgItem(dialogWindow, PositionsCombo);
            _placesLabel = Win32.GetDlgItem(dialogWindow, PlacesLabel);
            _placesCombo = Win32.GetDlgItem(dialogWindow, PlacesCombo);
            _orientToViewChk = Win32.GetDlgItem(dialogWindow, OrientToViewChk);
            _correctLinesOffAxisChk = Win32.GetDlgItem(dialogWindow, CorrectLinesOffAxisChk);
            _categoriesLabel = Win32.GetDlgItem(dialogWindow, CategoriesLabel);
            _categoriesCombo = Win32.GetDlgItem(dialogWindow, CategoriesCombo);
            _importFormItLevelsChk = Win32.GetDlgItem(dialogWindow, ImportFormItLevelsChk);

            // A fresh view model per call means no selection carries over from an earlier attach.
            _attachReferenceVm = new AttachReferenceVm();

            // Must run after every handle above is resolved, since it reads through the static
            // fields.
            SetupSettingsWindow(filePath);

            var attachReferenceWin = new AttachReferenceWindow(parentWindow) {AttachReferenceVm = _attachReferenceVm};

            // ShowDialog returns a nullable bool, so comparing with true treats both false and
            // null as cancel.
            if (true != attachReferenceWin.ShowDialog()) return false;

            // Write-back happens only on OK, so canceling leaves the native dialog as it was.
            SetupNativeDialog();

            return true;
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Reads the native dialog's state into the view model; 260 is the character limit used for
        /// every GetWindowText call. Win32 marks access keys with "&amp;" and WPF with "_", so
        /// labels are converted: "&amp;Colors:" becomes "_Colors:".
        /// </summary>
        private static void SetupSettingsWindow(string filePath)
        {
            // The title and the OK and Cancel captions are copied so the WPF window uses the
            // native dialog's own wording.
            _attachReferenceVm.DlgTitle = Win32.GetWindowText(_dialogWindow, 260);
            _attachReferenceVm.OKLabel = Win32.GetWindowText(Win32.GetDlgItem(_dialogWindow, Win32.IDOK), 260).Replace("&", "_");
            _attachReferenceVm.CancelLabel = Win32.GetWindowText(Win32.GetDlgItem(_dialogWindow, Win32.IDCANCEL), 260).Replace("&", "_");

            _attachReferenceVm.FileName = Path.GetFileName(filePath);
            _attachReferenceVm.FilePath = filePath;
            // Here "&" is dropped rather than turned into "_", so the document label gets no
            // access key.
            _attachReferenceVm.DocumentLabel = Win32.GetWindowText(_fileNameLabel, 260).Replace("&", "");

            // Every control block is guarded by a zero-handle check, so controls the dialog lacks
            // leave their view model properties unset.
            if (IntPtr.Zero != _currentViewOnlyChk)
            {
                _attachReferenceVm.CurrentViewOnlyEnabled = Win32.IsWindowEnabled(_currentViewOnlyChk);
                _attachReferenceVm.CurrentViewOnlyVisible = Win32.IsWindowStyleVisible(_currentViewOnlyChk);
                _attachReferenceVm.CurrentViewOnly = Win32.GetCheckBoxState(_currentViewOnlyChk);
                _attachReferenceVm.CurrentViewOnlyLabel = Win32.GetWindowText(_currentViewOnlyChk, 260).Replace("&", "_");
            }

            if (IntPtr.Zero != _colorsCombo)
            {
                if (IntPtr.Zero != _colorsLabel)
                {
                    _attachReferenceVm.ColorsLabel = Win32.GetWindowText(_colorsLabel, 260).Replace("&", "_");
                }

                // Enabled state is captured before the combo is force-enabled below, so the saved
                // value is the dialog's real state.
                _attachReferenceVm.ColorsEnabled = Win32.IsWindowEnabled(_colorsCombo);
                _attachReferenceVm.ColorsVisible = Win32.IsWindowStyleVisible(_colorsCombo);

                // must enabled in order to get selected index and items
                Win32.EnableWindow(_colorsCombo, true);
                _attachReferenceVm.Colors = Win32.GetComboBoxDictionaryItems(_colorsCombo);
                _attachReferenceVm.Color = Win32.GetComboBoxSelectedIndex(_colorsCombo);
                // Restores the state saved above so the native combo looks the same after the
                // read.
                Win32.EnableWindow(_colorsCombo, _attachReferenceVm.ColorsEnabled);
            }

            // Same read pattern as colors: label, state, force-enable, items and selection, then
            // restore.
            if (IntPtr.Zero != _layersCombo)
            {
                if (IntPtr.Zero != _layersLabel)
                {
                    _attachReferenceVm.LayersLabel = Win32.GetWindowText(_layersLabel, 260).Replace("&", "_");
                }

                _attachReferenceVm.LayersEnabled = Win32.IsWindowEnabled(_layersCombo);
                _attachReferenceVm.LayersVisible = Win32.IsWindowStyleVisible(_layersCombo);

                // must enabled in order to get selected index and items
                Win32.EnableWindow(_layersCombo, true);
                _attachReferenceVm.Layers = Win32.GetComboBoxDictionaryItems(_layersCombo);
                _attachReferenceVm.Layer = Win32.GetComboBoxSelectedIndex(_layersCombo);
                Win32.EnableWindow(_layersCombo, _attachReferenceVm.LayersEnabled);
            }

            if (IntPtr.Zero != _unitsCombo)
            {
                if (IntPtr.Zero != _unitsLabel)
                {
                    _attachReferenceVm.UnitsLabel = Win32.GetWindowText(_unitsLabel, 260).Replace("&", "_");
                }

                // The custom ratio box is read only inside the units block, so if the units combo
                // is missing the ratio is never read.
                if (IntPtr.Zero != _customUnitTxtBox)
                {
                    // Saved state lets SetupNativeDialog write the ratio back only when the box
                    // was enabled.
                    _attachReferenceVm.CustomRatioEnabled = Win32.IsWindowEnabled(_customUnitTxtBox);
                    _attachReferenceVm.CustomRatioVisible = Win32.IsWindowStyleVisible(_customUnitTxtBox);

                    // must enabled in order to get selected index and items
                    Win32.EnableWindow(_customUnitTxtBox, true);
                    // The ratio is kept as raw text; the WPF text box filters what can be typed
                    // into it.
                    _attachReferenceVm.CustomRatio = Win32.GetWindowText(_customUnitTxtBox, 260);
                    Win32.EnableWindow(_customUnitTxtBox, _attachReferenceVm.CustomRatioEnabled);
                }

                // Units state is read after the custom box, and the force-enable and restore
                // pattern is repeated here.
                _attachReferenceVm.UnitsEnabled = Win32.IsWindowEnabled(_unitsCombo);
                _attachReferenceVm.UnitsVisible = Win32.IsWindowStyleVisible(_unitsCombo);

                // must enabled in order to get selected index and items
                Win32.EnableWindow(_unitsCombo, true);
                _attachReferenceVm.Units = Win32.GetComboBoxDictionaryItems(_unitsCombo);
                _attachReferenceVm.Unit = Win32.GetComboBoxSelectedIndex(_unitsCombo);
                Win32.EnableWindow(_unitsCombo, _attachReferenceVm.UnitsEnabled);
            }

            if (IntPtr.Zero != _positionsCombo)
            {
                if (IntPtr.Zero != _positionsLabel)
                {
                    _attachReferenceVm.PositionsLabel = Win32.GetWindowText(_positionsLabel, 260).Replace("&", "_");
                }

                _attachReferenceVm.PositionsEnabled = Win32.IsWindowEnabled(_positionsCombo);
                _attachReferenceVm.PositionsVisible = Win32.IsWindowStyleVisible(_positionsCombo);

                // must enabled in order to get selected index and items
                Win32.EnableWindow(_positionsCombo, true);
                _attachReferenceVm.Positions = Win32.GetComboBoxDictionaryItems(_positionsCombo);
                _attachReferenceVm.Position = Win32.GetComboBoxSelectedIndex(_positionsCombo);
                Win32.EnableWindow(_positionsCombo, _attachReferenceVm.PositionsEnabled);
            }

            if (IntPtr.Zero != _placesCombo)
            {
                if (IntPtr.Zero != _placesLabel)
                {
                    _attachReferenceVm.PlacesLabel = Win32.GetWindowText(_placesLabel, 260).Replace("&", "_");
                }

                _attachReferenceVm.PlacesEnabled = Win32.IsWindowEnabled(_placesCombo);
                _attachReferenceVm.PlacesVisible = Win32.IsWindowStyleVisible(_placesCombo);

                // must enabled in order to get selected index and items
                Win32.EnableWindow(_placesCombo, true);
                _attachReferenceVm.Places = Win32.GetComboBoxDictionaryItems(_placesCombo);
                _attachReferenceVm.Place = Win32.GetComboBoxSelectedIndex(_placesCombo);
                Win32.EnableWindow(_placesCombo, _attachReferenceVm.PlacesEnabled);
            }

            // Check boxes need no force-enable; their label, state and check value are read
            // directly.
            if (IntPtr.Zero != _orientToViewChk)
            {
                _attachReferenceVm.OrientToViewEnabled = Win32.IsWindowEnabled(_orientToViewChk);
                _attachReferenceVm.OrientToViewVisible = Win32.IsWindowStyleVisible(_orientToViewChk);
                _attachReferenceVm.OrientToView = Win32.GetCheckBoxState(_orientToViewChk);
                _attachReferenceVm.OrientToViewLabel = Win32.GetWindowText(_orientToViewChk, 260).Replace("&", "_");
            }

            if (IntPtr.Zero != _correctLinesOffAxisChk)
            {
                _attachReferenceVm.CorrectLinesOffAxisEnabled = Win32.IsWindowEnabled(_correctLinesOffAxisChk);
                _attachReferenceVm.CorrectLinesOffAxisVisible = Win32.IsWindowStyleVisible(_correctLinesOffAxisChk);
                _attachReferenceVm.CorrectLinesOffAxis = Win32.GetCheckBoxState(_correctLinesOffAxisChk);
                _attachReferenceVm.CorrectLinesOffAxisLabel = Win32.GetWindowText(_correctLinesOffAxisChk, 260).Replace("&", "_");
            }

            if (IntPtr.Zero != _categoriesCombo)
            {
                if (IntPtr.Zero != _categoriesLabel)
                {
                    _attachReferenceVm.CategoriesLabel = Win32.GetWindowText(_categoriesLabel, 260).Replace("&", "_");
                }

                _attachReferenceVm.CategoriesEnabled = Win32.IsWindowEnabled(_categoriesCombo);
                _attachReferenceVm.CategoriesVisible = Win32.IsWindowStyleVisible(_categoriesCombo);

                // must enabled in order to get selected index and items
                Win32.EnableWindow(_categoriesCombo, true);
                _attachReferenceVm.Categories = Win32.GetComboBoxDictionaryItems(_categoriesCombo);
                _attachReferenceVm.Category = Win32.GetComboBoxSelectedIndex(_categoriesCombo);
                Win32.EnableWindow(_categoriesCombo, _attachReferenceVm.CategoriesEnabled);
            }

            // Same check box pattern as the two above.
            if (IntPtr.Zero != _importFormItLevelsChk)
            {
                _attachReferenceVm.ImportFormItLevelsEnabled = Win32.IsWindowEnabled(_importFormItLevelsChk);
                _attachReferenceVm.ImportFormItLevelsVisible = Win32.IsWindowStyleVisible(_importFormItLevelsChk);
                _attachReferenceVm.ImportFormItLevels = Win32.GetCheckBoxState(_importFormItLevelsChk);
                _attachReferenceVm.ImportFormItLevelsLabel = Win32.GetWindowText(_importFormItLevelsChk, 260).Replace("&", "_");
            }

            // The worksets choice is shown only if the file parses as valid and is workshared; an
            // invalid file gives false.
            var fileInfo = new RevitBasicFileInfo(filePath);
            _attachReferenceVm.WorksetsVisible = fileInfo.Valid ? fileInfo.WorkShared : false;

            if (_attachReferenceVm.WorksetsVisible)
            {
                // Labels come from the resource library by ID, since the native dialog has no
                // matching controls to read.
                _attachReferenceVm.WorksetsLabel = Win32.GetNativeResourceString(RevitRes, WorksetsResourceID, "");
                _attachReferenceVm.AllWorksetsLabel = Win32.GetNativeResourceString(RevitRes, AllWorksetsResourceID, "");
                _attachReferenceVm.SpecifyWorksetLabel = Win32.GetNativeResourceString(RevitRes, SpecifyWorksetResourceID, "");

                // Starts on "all worksets"; unless the user changes it, SetupNativeDialog sends
                // AllWorkSetsCmd.
                _attachReferenceVm.SpecifyWorkset = false;
            }
        }

        /// <summary>
        /// Writes the view model back into the native controls. Each block is gated on the Visible
        /// flag captured during the read, so controls that were hidden are left untouched. It
        /// relies on the handles and view model left by the same SetAttachOptions call.
        /// </summary>
        private static void SetupNativeDialog()
        {
            if (_attachReferenceVm.CurrentViewOnlyVisible)
            {
                Win32.SetCheckBoxState(_currentViewOnlyChk, _attachReferenceVm.CurrentViewOnly);
            }

            if (_attachReferenceVm.ColorsVisible)
            {
                // SetComboBoxItem gets the dialog, the combo handle and its control ID along with
                // the chosen index, so the selection can be applied to the combo owned by that
                // dialog.
                Win32.SetComboBoxItem(_dialogWindow, _colorsCombo, _attachReferenceVm.Color, ColorsCombo, -1);
            }

            if (_attachReferenceVm.LayersVisible)
            {
                Win32.SetComboBoxItem(_dialogWindow, _layersCombo, _attachReferenceVm.Layer, LayersCombo, -1);
            }

            if (_attachReferenceVm.UnitsVisible)
            {
                Win32.SetComboBoxItem(_dialogWindow, _unitsCombo, _attachReferenceVm.Unit, UnitsCombo, -1);

                // The ratio text is written only if the box was enabled when read, so a disabled
                // ratio field is never overwritten.
                if (_attachReferenceVm.CustomRatioEnabled)
                {
                    Win32.SetWindowText(_customUnitTxtBox, _attachReferenceVm.CustomRatio);
                }
            }

            if (_attachReferenceVm.PositionsVisible)
            {
                Win32.SetComboBoxItem(_dialogWindow, _positionsCombo, _attachReferenceVm.Position, PositionsCombo, -1);
            }

            if (_attachReferenceVm.PlacesVisible)
            {
                Win32.SetComboBoxItem(_dialogWindow, _placesCombo, _attachReferenceVm.Place, PlacesCombo, -1);
            }

            if (_attachReferenceVm.OrientToViewVisible)
            {
                Win32.SetCheckBoxState(_orientToViewChk, _attachReferenceVm.OrientToView);
            }

            if (_attachReferenceVm.CorrectLinesOffAxisVisible)
            {
                Win32.SetCheckBoxState(_correctLinesOffAxisChk, _attachReferenceVm.CorrectLinesOffAxis);
            }

            if (_attachReferenceVm.CategoriesVisible)
            {
                Win32.SetComboBoxItem(_dialogWindow, _categoriesCombo, _attachReferenceVm.Category, CategoriesCombo, -1);
            }

            if (_attachReferenceVm.ImportFormItLevelsVisible)
            {
                Win32.SetCheckBoxState(_importFormItLevelsChk, _attachReferenceVm.ImportFormItLevels);
            }

            if (_attachReferenceVm.WorksetsVisible)
            {
                // Sends a WM_COMMAND with the command ID in wParam and zero lParam, as if the user
                // had chosen the option in the native dialog: SpecifyWorkset true sends
                // SpecifyWorkSetCmd, otherwise AllWorkSetsCmd.
                Win32.SendMessage(_dialogWindow, (int)Win32.Msg.WM_COMMAND, new IntPtr(_attachReferenceVm.SpecifyWorkset ? SpecifyWorkSetCmd : AllWorkSetsCmd), IntPtr.Zero);
            }
        }
        #endregion
    }
}
