/*
 * Main window of the log tool. At construction it fills the preset and priority combo boxes and
 * lists the existing log files that LogFindingUtils finds through the logging configuration XML
 * files. The buttons then act on that list or on those configuration files: zipping the checked
 * logs, exporting the highlighted log to an xlsx workbook, replacing configurations with a preset,
 * or rewriting every configuration with the chosen priority. After a preset is applied, the log
 * list is loaded again, since the new configurations may name other log files.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using Microsoft.Win32;

namespace Bentley.ProjectWise.LogManagementTool
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml: the log files of the logging configuration, the presets, and the actions on them.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();

            PresetUtils.FindExistingPresets();
            // Names are listed in the order of PresetUtils.presets, so the combo box's
            // SelectedIndex can index that list directly when a preset is applied.
            PresetComboBox.ItemsSource = PresetUtils.presets.Select(p => p.DecoratedName).ToList();
            PriorityComboBox.ItemsSource = Enum.GetValues(typeof(PresetUtils.LoggerPriority));
            // Starting on the first priority gives SetPriorityButton_Click a selected item to
            // cast.
            PriorityComboBox.SelectedIndex = 0;
            loadLogFiles();
        }

        private void loadLogFiles()
        {
            LogListBox.ItemsSource = LogFindingUtils.getLogFiles();
        }

        private void ZipButton_Click(object sender, RoutedEventArgs e)
        {
            var selectedFiles = LogListBox.Items.Cast<LogFile>().Where(f => f.IsSelected).Select(f => f.FullPath).ToList();
            SaveFileDialog dialog = new SaveFileDialog { Filter = "Zip archive (*.zip)|*.zip", FileName = "logs.zip", OverwritePrompt = false };
            // When no log is checked, the count test short-circuits and the save dialog is never
            // shown.
            if (selectedFiles.Count == 0 || dialog.ShowDialog(this) != true)
                return;

            ZipUtils.CompressLogsIntoZip(selectedFiles, dialog.FileName, BackupCheckBox.IsChecked == true);
            MessageBox.Show(this, string.Format("{0} log file(s) zipped into {1}", selectedFiles.Count, dialog.FileName));
        }

        private void ExportButton_Click(object sender, RoutedEventArgs e)
        {
            LogFile logFile = LogListBox.SelectedItem as LogFile;
            if (logFile == null)
                return;
            SaveFileDialog dialog = new SaveFileDialog { Filter = "Excel workbook (*.xlsx)|*.xlsx", FileName = Path.ChangeExtension(logFile.FileName, ".xlsx") };
            if (dialog.ShowDialog(this) != true)
                return;

            ExcelUtils.SaveLogAsXLSXOpenXML(logFile.FullPath, dialog.FileName);
            MessageBox.Show(this, "Log exported to " + dialog.FileName);
        }

        private void ApplyPresetButton_Click(object sender, RoutedEventArgs e)
        {
            if (PresetComboBox.SelectedIndex < 0)
                return;

            int count = PresetUtils.ApplyPreset(PresetUtils.presets[PresetComboBox.SelectedIndex]);
            MessageBox.Show(this, string.Format("{0} logging configuration file(s) replaced", count));
            loadLogFiles();
        }

        private void SetPriorityButton_Click(object sender, RoutedEventArgs e)
        {
            var priority = (PresetUtils.LoggerPriority)PriorityComboBox.SelectedItem;
            foreach (string xmlFilePath in LogFindingUtils.getLogXMLFilePaths())
            {
                // Each configuration is written to a .new file beside it, which is then copied
                // over the original and deleted.
                string newFilePath = xmlFilePath + ".new";
                PresetUtils.SetLogPriority(xmlFilePath, newFilePath, priority);
                File.Copy(newFilePath, xmlFilePath, true);
                File.Delete(newFilePath);
            }
            MessageBox.Show(this, "Log priority set to " + priority);
        }
    }
}
