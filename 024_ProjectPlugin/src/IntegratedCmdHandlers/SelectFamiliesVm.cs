/*
 * View-model types for choosing Revit families. FamilyItem wraps a Family, reads its name and
 * category straight from it, and tracks a selection flag. SelectFamiliesVm holds the items and the
 * window.
 */
using Autodesk.Revit.DB;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  public class FamilyItem : PropertyObservable
  {
    private Family _family;
    private bool _isSelected;

    public FamilyItem(Family fam)
    {
      _family = fam;
      _isSelected = false;
    }

    public Family Family { get { return _family; } }

    public bool IsSelected
    {
      get { return _isSelected; }
      set
      {
        // Setting the same value again raises no change notification.
        if (_isSelected == value) return;
        _isSelected = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsSelected));
      }
    }

    public string Category { get { return Family.FamilyCategory.Name; } }

    public string Name { get { return Family.Name; } }

    public SelectFamiliesVm SelectFamiliesVm { get; set; }

    public List<string> Symbols { get; set; }

    public string SymbolsText
    {
      // Joins the names with ", ", e.g. ["A","B","C"] gives "A, B, C". Symbols must be set and
      // non-empty, because Aggregate without a seed throws on an empty sequence.
      get { return Symbols.Aggregate((current, next) => current + ", " + next); }
    }
  }

  public class SelectFamiliesVm : PropertyObservable
  {
    public List<FamilyItem> FamilyItems { get; set; }

    public SelectFamiliesWindow SelectFamiliesWindow { get; set; }
  }
}
