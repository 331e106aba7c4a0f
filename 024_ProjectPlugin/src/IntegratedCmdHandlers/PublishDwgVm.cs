/*
 * Holds the choices for the DWG publish dialog: the available DWG setting names and sheet sets,
 * each with its selected item.
 */
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.DB;
using PwdiProject;
using PwdiProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using static ProjectWise.Integrations.Common.Utils.PropertySupport;
using View = Autodesk.Revit.DB.View;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class PublishDwgVm : PropertyObservable
    {
        /// <summary>
        /// Replacing these lists raises no change notification, so bindings see only the lists
        /// present when they were read.
        /// </summary>
        public List<string> DWGSettigsNames { get; set; }

        private string _selectedDWGSetting;
        public string SelectedDWGSetting
        {
            get => _selectedDWGSetting;
            set
            {
                // Assigning the current value is ignored, so PropertyChanged fires only on a real
                // change; the property name is taken from the expression rather than a string
                // literal.
                if (_selectedDWGSetting == value)
                    return;
                _selectedDWGSetting = value;
                OnPropertyChanged(ExtractPropertyName(() => SelectedDWGSetting));
            }
        }

        public List<ViewSheetSetVm> ViewSets { get; set; }
        private ViewSheetSetVm _selectedViewSet;
        public ViewSheetSetVm SelectedViewSet
        {
            get => _selectedViewSet;
            set
            {
                if (_selectedViewSet == value)
                    return;
                _selectedViewSet = value;
                OnPropertyChanged(ExtractPropertyName(() => SelectedViewSet));
            }
        }
   }
}
