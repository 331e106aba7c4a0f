/*
 * Adds project-aware behaviour to tree nodes: a context menu, rename and delete commands, and
 * resynchronisation when the project document reloads. Each node subscribes to the document's
 * ProjectReloaded event in its constructor and is unsubscribed through Release, which also walks
 * the cached children. On reload a node finds its object again by Id and rebinds the menu command
 * parameters. It then either clears its subtree when the object is gone or lets the subclass
 * reconcile its children, typically through the generic UpdateChildren. Rename and delete run
 * inside a ProjectLocker, and a lock failure or a missing object is reported by message box before
 * anything else happens.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Editors;
using SolriLia;

namespace PwdiProjectPresentation.NodeViewModels
{
  public abstract class BaseTreeNodeWithCommandsVm : BaseTreeNodeVm
  {
    #region Свойства

    protected List<ContextMenuItem> _contextMenuItems;
    protected IProjectHolder _ph;
    protected BaseTreeNodeWithCommandsVm parent => _parent as BaseTreeNodeWithCommandsVm;
    /// <summary>
    /// Follows parent links while they are of this type; a parent of another BaseTreeNodeVm type
    /// ends the walk as if it were the root.
    /// </summary>
    protected BaseTreeNodeWithCommandsVm Root
    {
      get
      {
        var p = this;
        while (p.parent != null)
          p = p.parent;
        return p;
      }
    }

    protected BaseTreeNodeWithCommandsVm(BaseTreeNodeWithCommandsVm parent, NamedObject namedObject, IProjectHolder ph)
        : base(parent, namedObject)
    {
      _ph = ph;
      if (namedObject != null)
      {
        UpdateContextMenu_internal();
      }

      if (_ph != null) 
        _ph.ProjectDocument.ProjectReloaded += Project_ProjectReloaded;
    }

    /// <summary>
    /// Unsubscribes the node and, recursively, every cached descendant, so discarded nodes stop
    /// receiving reload events. Null is ignored, which covers children that become null after the
    /// cast in ReleaseChildren because they are not of this type.
    /// </summary>
    private static void Release(BaseTreeNodeWithCommandsVm node)
    {
      if (node == null)
        return;
      if (node._ph != null)
        node._ph.ProjectDocument.ProjectReloaded -= node.Project_ProjectReloaded;
      node.ReleaseChildren();
    }

    private void ReleaseChildren()
    {
      if (_children != null)
        foreach (var ch in _children)
          Release(ch as BaseTreeNodeWithCommandsVm);
    }

    /// <summary>
    /// Lets an observer, when one is registered, add its own items for the current object before
    /// bindings are told the menu changed.
    /// </summary>
    protected void UpdateContextMenu_internal()
    {
      if (ObservableCommand.Observer != null)
          ObservableCommand.Observer.AddCustomItemsToMenu(Object, _contextMenuItems);
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
    }

    protected virtual void UpdateContextMenu()
    {
      UpdateContextMenu_internal();
    }

    public void RaiseUpdateContextMenu()
    {
      UpdateContextMenu();
    }

    protected virtual void Project_ProjectReloaded(object sender, ProjectReloadedEventArgs e)
    {
      if (Object == null)
        return;

      NamedObject newObj;
      // A missing Id leaves newObj null, so a deleted object marks the node as not alive.
      e.Objects.TryGetValue(Object.Id, out newObj);
      Object = newObj;
      IsAlive = Object != null;
      // Commands would keep the old object as their parameter unless rebound here; separators
      // carry no command.
      foreach (var itm in _contextMenuItems)
      {
        if (itm.IsSeparator)
          continue;
        itm.ItemCommand.Paramater = newObj;
        itm.Parameter = newObj;
      }

      if (!IsAlive) // object deleted
      {
        if (_children != null) // remove all children
        {
          ReleaseChildren();
          _children.Clear();
          OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
        }
        return;
      }


      if (_children != null) // Update children
        UpdateChildren(e.Objects);
    }

    public virtual List<ContextMenuItem> ContextMenuItems => _contextMenuItems;

    /// <summary>
    /// Reconciles child nodes of type NT against realObjects and leaves children of other types
    /// alone. A child survives only if its Id is in both actualObjects and realObjects. Example:
    /// with children A and B, actualObjects holding A and C, and realObjects listing A and C, B is
    /// released and removed, A stays, and a new node for C is appended at the end. NT needs a
    /// constructor that takes this node, the object and the project holder, because it is built
    /// through Activator.
    /// </summary>
    protected void UpdateChildren<NT, OT>(Dictionary<Guid, NamedObject> actualObjects, IEnumerable<OT> realObjects)
        where NT : BaseTreeNodeWithCommandsVm
        where OT : NamedObject
    {
      var objectsToDelete = new List<BaseTreeNodeWithCommandsVm>();
      var objectsAlreadyInTheTree = new Dictionary<Guid, NT>();
      foreach (var item in _children)
      {
        if (!(item is NT i)) continue;
        if (!actualObjects.ContainsKey(i.Object.Id) || !realObjects.Any(o => o.Id == i.Object.Id))
        {
          objectsToDelete.Add(i);
        }
        else
        {
          objectsAlreadyInTheTree[i.Object.Id] = i;
        }
      }

      foreach (var item in realObjects)
      {
        if (!objectsAlreadyInTheTree.ContainsKey(item.Id))
        {
          var nodeVm = Activator.CreateInstance(typeof(NT), this, item, _ph) as NT;
          _children.Add(nodeVm);
        }
      }

      foreach (var objectToDelete in objectsToDelete)
      {
        Release(objectToDelete);
        _children.Remove(objectToDelete);
      }
    }

    public virtual void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
    {
    }

    protected virtual Window EditorDialog
    {
      // Builds a new window on every read, so each rename shows a fresh dialog.
      get { return ObservableCommand.Observer?.GetCustomEditor(Object) ?? new RenameWindow {DataContext = Object}; }
    }

    public virtual void OnEditFinished()
    {
    }

    public virtual void SyncWithObject()
    {
    }

    public virtual void RenameCmdExecute(object parameter) 
    {
      using (new ScopesLogger())
      using (var pl = new ProjectLocker(_ph.ProjectDocument))
      {
        // This subclass hook runs before the lock check, so it runs even when the rename is then
        // refused.
        SyncWithObject();
        if (!pl.Locked)
        {
          Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project,
            LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Edit,
            MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }

        if (Object == null)
        {
          Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project,
            LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Edit,
            MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }

        // ShowDialog returns a nullable bool, and only an explicit true counts as accepted.
        // NeedUpdate is set only in that case, so a cancelled edit leaves the project as it is.
        if (EditorDialog.ShowDialog() == true)
        {
          pl.NeedUpdate = true;
          Name = Object.Name;
          _ph.RaiseCurrentObjectUpdated(Object);
          UpdateContextMenu();
          UpdateItemView();
          if (Object is IWithParentFolder f)
            _ph.ProjectBrowserViewModel.Update(f);
          OnEditFinished();
        }
      }
    } 
    
    public virtual bool RenameCmdCanExecute(object parameter) 
    {
      return (parameter != null) && (_ph != null);
    }

    public virtual void DeleteCmdExecute(object parameter) 
    {
      using (new ScopesLogger())
      using (var pl = new ProjectLocker(_ph.ProjectDocument))
      {
        if (!pl.Locked)
        {
          Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Delete,
            MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }

        if (Object == null)
        {
          Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project, LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Delete,
            MessageBoxButton.OK, MessageBoxImage.Hand);
          return;
        }

        if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Do_you_want_to_delete____0____, Object.Name),
          LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Delete,
          MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
          pl.NeedUpdate = true;

          // The base HandleDeleteThisItem returns false, so without an override a confirmed delete
          // only sets NeedUpdate.
          if (HandleDeleteThisItem())
          {
            pl.NeedUpdate = true;
            if (_children != null) // If children were made, clear them
            {
              ReleaseChildren();
              _children.Clear();
            }
            Name = Object.Name;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
            _ph.RaiseCurrentObjectUpdated(Object);
            // The parent's cache is released and set to null so that its Children getter rebuilds
            // the list without the deleted item.
            if (_parent != null)
            {
              parent.ReleaseChildren();
              parent._children = null;
              _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
            }
          }
        }
      }
    }

    protected virtual bool HandleDeleteThisItem()
    {
      return false;
    }

    public virtual bool DeleteCmdCanExecute(object parameter)
    {
      return (parameter != null) && (_ph != null);
    }

    public virtual string ObjectType
    {
      get
      {
        if (Object == null) return null;
        return Object.GetType().Name;
      }
    }

    /// <summary>
    /// Recurses only into children that have already been created; every cached child must be a
    /// BaseTreeNodeWithCommandsVm, or the cast throws.
    /// </summary>
    public void UpdateCommandsAvailability()
    {
      ContextMenuItems.Where(itm => itm.ItemCommand != null).ToList()
        .ForEach(itm => itm.ItemCommand.RaiseCanExecuteChanged());
      if (_children == null)
        return;
      foreach (var ch in _children)
        ((BaseTreeNodeWithCommandsVm)ch).UpdateCommandsAvailability();
    }

    #endregion
  }
}
