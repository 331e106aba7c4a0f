/*
 * View model for the DWG publish dialog. It holds the DWG export setting names and the sheet sets
 * on offer, along with the two current selections. Only the selection setters raise
 * PropertyChanged, and only when the value really changes. The two lists raise no notification, so
 * they need to be filled before the view binds to them.
 */
using ProjectPlugin.Utils;
using System.Collections.Generic;

namespace ProjectPlugin
{
    public class PublishDwgVm : PwdiProjectPresentation.PropertyObservable
    {
        #region Public Properties

        public List<string> DWGSettigsNames { get; set; }

        public string SelectedDWGSetting
        {
            get
            {
                return _selectedDWGSetting;
            }
            set
            {
                if ( _selectedDWGSetting != value )
                {
                    _selectedDWGSetting = value;
                    // The property name is taken from the lambda rather than from a string
                    // literal.
                    OnPropertyChanged( PwdiProjectPresentation.PropertySupport.ExtractPropertyName( () => SelectedDWGSetting ) );
                }
            }
        }

        public List<ViewSheetSetVm> ViewSets { get; set; }

        public ViewSheetSetVm SelectedViewSet
        {
            get
            {
                return _selectedViewSet;
            }
            set
            {
                // ViewSheetSetVm does not override equality, so this compares references.
                if ( _selectedViewSet != value )
                {
                    _selectedViewSet = value;
                    OnPropertyChanged( PwdiProjectPresentation.PropertySupport.ExtractPropertyName( () => SelectedViewSet ) );
                }
            }
        }

        #endregion

        #region Private Fields

        private string _selectedDWGSetting;
        private ViewSheetSetVm _selectedViewSet;

        #endregion
    }

}
