/*
 * Holds the selection state for a dialog that chooses which resolve items an action applies to.
 * Each item carries its own IsItemSelected flag, and three mode flags drive it. Setting
 * IsAllSelected to true selects every item. Setting IsUnresolvedSelected to true selects only
 * items without a resolved path. IsCustomSelected changes no items. Each mode setter raises a
 * change notification only when its value actually changes.
 */
using System.Collections.Generic;
using System.Linq;
using CivilDataShortcut.Presentation.DsResolve;
using ProjectWise.Integrations.Common.Utils;

namespace CivilDataShortcut.Presentation.DsResolve
{
    public class DsResolveApplyToVm : PropertyObservable
    {
        private bool _IsUnresolvedSelected;
        private bool _IsCustomSelected;
        public string WndTitle { get; set; } 
        public string WndComment { get; set; } 
        
        public List<DsResolveItemVm> Items { get; private set; }

        /// <summary>
        /// Starts as true so the initial mode matches the constructor, which marks every item
        /// selected.
        /// </summary>
        private bool _IsAllSelected = true;
        
        public DsResolveApplyToVm(List<DsResolveItemVm> items)
        {
            WndTitle = LocalizedStrings.DsResolveApplyTo_WndTitle;
            WndComment = LocalizedStrings.DsResolveApplyTo_WndComment;
            // The list is kept by reference, so selection changes made here are visible to whoever
            // passed it in.
            Items = items;
            
            foreach (var i in Items)
            {
                i.IsItemSelected = true;
            }
        }
        
        public bool IsAllSelected
        {
            get { return _IsAllSelected; }
            set 
            { 
                // Returning early skips both the item loop and the change notification when the
                // value is unchanged.
                if (value == _IsAllSelected) return;
                _IsAllSelected = value;
                // Clearing the flag leaves the items' selections as they were; only setting it
                // selects everything.
                if (_IsAllSelected)
                {
                    foreach (var i in Items)
                    {
                        i.IsItemSelected = true;
                    }
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsAllSelected));
            }
        }
        
        public bool IsUnresolvedSelected
        {
            get { return _IsUnresolvedSelected; }
            set 
            { 
                if (value == _IsUnresolvedSelected) return;
                _IsUnresolvedSelected = value;
                if (_IsUnresolvedSelected)
                {
                    // An item counts as unresolved when ResolvedPath is null or empty. For
                    // example, paths "a", null and "" leave the first item deselected and the
                    // other two selected.
                    var unresolved = Items.Where(i => string.IsNullOrEmpty(i.ResolvedPath));
                    foreach (var i in Items)
                    {
                        i.IsItemSelected = unresolved.Contains(i);
                    }
                }
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsUnresolvedSelected));
            }
        }
        
        public bool IsCustomSelected
        {
            get { return _IsCustomSelected; }
            set 
            { 
                if (value == _IsCustomSelected) return;
                // Only the flag changes here, so the items keep whatever selection they already
                // had.
                _IsCustomSelected = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsCustomSelected));
            }
        }
    }
}
