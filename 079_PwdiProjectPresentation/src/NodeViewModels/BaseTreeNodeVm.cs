/*
 * Base view model for a tree node that wraps a NamedObject and exposes bindable display state:
 * name, image, margin, font, selection, expansion, liveness and several mapping flags. Each setter
 * stores the value and raises a change notification for its property, and most of them skip the
 * notification when the value is unchanged. Subclasses supply Children. The base keeps the
 * _children cache and the parent link, which are used to invalidate the child list and to expand
 * ancestors.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using System.Windows;
using ProjectWise.Integrations.Common;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using SolriLia;

namespace PwdiProjectPresentation.NodeViewModels
{
  public abstract class BaseTreeNodeVm : PropertyObservable
  {
    #region Инициализация

    /// <summary>
    /// The name is copied from the wrapped object once, at construction, so later changes to the
    /// object's name are not seen until Name is set again. A null namedObject is allowed and leaves
    /// Name null. New nodes start alive and with the default margin string.
    /// </summary>
    protected BaseTreeNodeVm(BaseTreeNodeVm parent, NamedObject namedObject)
    {
      Object = namedObject;
      _parent = parent;
      _margin = "-5 0 0 0";
      _isAlive = true;
      if (namedObject != null)
      {
        _name = namedObject.Name;
      }
    }

    #endregion

    #region Свойства

    /// <summary>
    /// Cache of child nodes shared with subclasses and with the derived command base class; null
    /// means it has not been built yet or was invalidated.
    /// </summary>
    internal ObservableCollection<BaseTreeNodeVm> _children;
    protected BaseTreeNodeVm _parent;

    private string _margin;
    public virtual string Margin
    {
      get => _margin;
      set
      {
        if (value == _margin) return;
        _margin = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Margin));
      }
    }

    private string _name;
    public virtual string Name
    {
      get => _name;
      set
      {
        if (value == _name) return;
        _name = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
      }
    }

    private string _image;
    public string Image
    {
      get => _image;
      set
      {
        if (_image == value) return;
        _image = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Image));
      }
    }

    public abstract ObservableCollection<BaseTreeNodeVm> Children { get; }

    /// <summary>
    /// The protected setter lets subclasses rebind the node to a new object instance, for example
    /// after a project reload.
    /// </summary>
    public NamedObject Object { get; protected set; }
    private bool _isActive;
    /// <summary>
    /// Unlike Name or IsSelected, this setter and the mapping-flag setters raise a notification on
    /// every assignment, even when the value is the same.
    /// </summary>
    public bool IsActive
    {
      get => _isActive;
      set
      {
        _isActive = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsActive));
      }
    }

    private bool _isPwMapped;
    public bool IsPwMapped
    {
      get => _isPwMapped;
      set
      {
        _isPwMapped = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsPwMapped));
      }
    }

    private bool _isLocalapped;

    public bool IsLocalMapped
    {
      get => _isLocalapped;
      set
      {
        _isLocalapped = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsLocalMapped));
      }
    }

    private bool _isRsMapped;
    public bool IsRsMapped
    {
      get => _isRsMapped;
      set
      {
        _isRsMapped = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsRsMapped));
      }
    }

    private bool _isA360Mapped;
    public bool IsA360Mapped
    {
      get => _isA360Mapped;
      set
      {
        _isA360Mapped = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsA360Mapped));
      }
    }
    private bool _projectShareMapped;

    public bool IsProjectShareMapped
    {
      get => _projectShareMapped;
      set
      {
        _projectShareMapped = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsProjectShareMapped));
      }
    }

    public string ToolTip { get; set; }

    protected bool _isExpanded;

    public virtual bool IsExpanded
    {
      get => _isExpanded;
      set
      {
        if (value == _isExpanded) return;
        _isExpanded = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsExpanded));
      }
    }

    private bool _isSelected;
    public bool IsSelected
    {
      get => _isSelected;
      set
      {
        if (value == _isSelected) return;
        _isSelected = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsSelected));
      }
    }

    private FontStyle _fontStyle = FontStyles.Normal;
    public FontStyle FontStyle
    {
      get => _fontStyle;
      set
      {
        if (value == _fontStyle) return;
        _fontStyle = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FontStyle));
      }
    }

    private FontWeight _fontWeight = FontWeights.Normal;
    public FontWeight FontWeight
    {
      get => _fontWeight;
      set
      {
        if (value == _fontWeight) return;
        _fontWeight = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => FontWeight));
      }
    }

    /// <summary>
    /// Set to false when the wrapped object is no longer present; the constructor starts it as
    /// true.
    /// </summary>
    private bool _isAlive;
    public bool IsAlive
    {
      get => _isAlive;
      set
      {
        if (value == _isAlive) return;
        _isAlive = value;
        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsAlive));
      }
    }

    #endregion

    #region Команды

    /// <summary>
    /// Drops the cached collection and notifies Children so that any binding re-reads it through
    /// the subclass getter.
    /// </summary>
    public void InvalidateChildren()
    {
      _children = null;
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
    }

    /// <summary>
    /// Walks up through every ancestor, but not the node itself, so the node ends up inside an
    /// expanded branch; a root node has nothing to expand.
    /// </summary>
    public void ExpandParents()
    {
      for (var p = _parent; p != null; p = p._parent)
      {
        p.IsExpanded = true;
      }
    }

    public virtual void UpdateItemView()
    {
      // Overriden in concrete ViewModels
    }

    #endregion
  }
}
