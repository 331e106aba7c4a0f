/*
 * WPF dialog for choosing a DWG export setting and a sheet set, bound to a PublishDwgVm through
 * DataContext. It also holds ViewSheetSetVm, which wraps a named Revit ViewSet for display in that
 * dialog. OK sets DialogResult to true before closing, while Cancel closes without setting it.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using PwdiProjectPresentation;

namespace ProjectPlugin
{
    public partial class PublishDWGSettings : Window
    {
        #region Construction

        public PublishDWGSettings()
        {
            // Makes Revit's main window the owner of this dialog, so the dialog stays tied to it.
            WindowInteropHelper helper = new WindowInteropHelper( this ) { Owner = Application.MainWindow};
            InitializeComponent();

            ExportDWGTooltip.Text = LocalizedStrings.R_Export_Cad_Formats_DWG;
            PrintTooltip.Text = LocalizedStrings.R_Print;

            // Once loaded, focus moves forward to the first focusable control, so the keyboard
            // works right away.
            Loaded += (sender, e) => MoveFocus( new TraversalRequest( FocusNavigationDirection.Next ) );

            // Deferred to SourceInitialized because the window handle must exist before its
            // buttons can be removed.
            SourceInitialized += ( x, y ) => WindowExtensions.HideMinimizeAndMaximizeButtons(this);
        }

        #endregion

        #region Properties

        public PublishDwgVm PublishDWGVM
        {
            get
            {
                return DataContext as PublishDwgVm;
            }
            set
            {
                DataContext = value;
            }
        }

        #endregion

        #region UI handlers

        private void Ok_Click( object sender, RoutedEventArgs e )
        {
            DialogResult = true;
            Close();
        }

        private void Cancel_Click( object sender, RoutedEventArgs e )
        {
            Close();
        }

        #endregion
    }

    public class ViewSheetSetVm
    {
        #region Public Properties

        public string Name { get; set; }

        public ViewSet Sheets { get; set; }

        /// <summary>
        /// Lists sheet titles one per line, built on first read and then cached, so later changes
        /// to Sheets are not reflected. For example, sheets titled "A1" and "A2" give "A1\nA2".
        /// </summary>
        public string ToolTip
        {
            get
            {
                if ( null != _toolTip )
                    return _toolTip;

                _toolTip = "";
                foreach ( View sheet in Sheets ) // namespace Autodesk.Revit.DB
                {
                    _toolTip += sheet.Title;
                    _toolTip += "\n";
                }

                _toolTip = _toolTip.TrimEnd( new char[] { '\n' } );

                return _toolTip;
            }
        }

        public int SheetsCount
        {
            // Sheets must be assigned before SheetsCount or ToolTip is read.
            get { return Sheets.Size; }
        }

        #endregion

        #region Private Fields

        private string _toolTip;

        #endregion
    }
}
