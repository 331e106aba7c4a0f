/*
 * Code-behind for a settings window whose data context is a PublishDwgVm, plus a view model that
 * describes one set of Revit sheets for display.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public partial class PublishDWGSettings
    {
        public PublishDWGSettings()
        {
            // Setting Owner through the interop helper parents this WPF window to the Revit main
            // window handle before it is shown.
            new WindowInteropHelper(this)
            {
                Owner = Application.MainWindow
            };

            InitializeComponent();
            ExportDWGTooltip.Text = LocalizedStrings.Export_Cad_Formats_DWG;
            PrintTooltip.Text = LocalizedStrings.Print;

            // Loaded moves keyboard focus to the first focusable element. The minimize and
            // maximize buttons are removed in SourceInitialized because the window handle exists
            // only from that point.
            Loaded += (sender, e) => MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            SourceInitialized += (x, y) => this.HideMinimizeAndMaximizeButtons();
        }

        public PublishDwgVm PublishDWGVM
        {
            get => DataContext as PublishDwgVm;
            set => DataContext = value;
        } 

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            // A true DialogResult tells the ShowDialog caller to proceed; Cancel leaves it unset,
            // so ShowDialog returns false.
            DialogResult = true;
            Close();
        }
        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }

    public class ViewSheetSetVm
    {
        private string _toolTip;

        public string Name { get; set; }

        public ViewSet Sheets { get; set; }

        public string ToolTip
        {
            get
            {
                // The tooltip is built once and cached as sheet titles, one per line, with the
                // last newline trimmed. An empty set gives an empty string, and later changes to
                // Sheets are not reflected.
                if (_toolTip != null)
                    return _toolTip;

                _toolTip = "";
                foreach (View viewSheet in Sheets)
                {
                    _toolTip += viewSheet.Title;
                    _toolTip += "\n";
                }
                _toolTip = _toolTip.TrimEnd('\n');
                return _toolTip;
            }
        }

        public int SheetsCount => Sheets.Size;
    }
}
