/*
 * Holds the wizard's title, its page list and the current page index. Assigning a page list resets
 * the index to 0. Each index change notifies bindings and sets AllowBack and AllowNext on the
 * newly selected page.
 */
using System.Collections.Generic;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.Controls
{
    public class PWDIWizardVm : PropertyObservable
    {
        string _wizTitle;

        public string WizTitle
        {
            get { return _wizTitle;  }
            set { _wizTitle = value; }
        }

        List<WizPageVm> _wizPages;

        public List<WizPageVm> WizPages
        {
            get { return _wizPages; }
            set
            {
                _wizPages = value;
                SelectedPageIdx = 0;
            }
        }

        int _selectedPageIdx = 0;

        public int SelectedPageIdx
        {
            get { return _selectedPageIdx; }
            set
            {
                _selectedPageIdx = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedPageIdx));
                // WizPages needs a page at the new index, including index 0 when a list is
                // assigned, because this setter reads that page.
                WizPages[_selectedPageIdx].AllowBack = _selectedPageIdx > 0;
                WizPages[_selectedPageIdx].AllowNext = _selectedPageIdx < WizPages.Count - 1;
            }
        }
    }
}
