/*
 * Holds one master entry for the conflict dialog: identity fields, its reference information, the
 * shortcuts it may choose from and those currently chosen. Only SelectedDataShorts raises a change
 * notification, and only when the whole list is replaced.
 */
namespace Bentley.DSProjectEditor
{
    using System.Collections.Generic;
    using System.Linq.Expressions;

    using DmsApi;

    public class MasterDrawingViewItem : PropertyObservable
    {
        /// <summary>
        /// Starts as an empty list so entries can be filled with Add before any assignment.
        /// </summary>
        private List<DatashortcutViewModel> _selectedDatashorts = new List<DatashortcutViewModel>();

        public string Odmaid { get; set; }

        public string Moniker { get; set; }

        public string Name { get; set; }

        public List<ReferenceInformation> RefInfos { get; set; }

        public List<DatashortcutViewModel> SelectedDataShorts
        {
            get
            {
                return _selectedDatashorts;
            }

            set
            {
                _selectedDatashorts = value;
                this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.SelectedDataShorts));
            }
        }

        public List<DatashortcutViewModel> AvailableDataShortcuts { get; set; }
    }
}
