/*
 * Base view model for project-tree nodes that carry context-menu commands. It keeps each node in
 * step with its project. On every ProjectReloaded event it swaps in the reloaded object with the
 * same id, marks the node dead when that object has gone, retargets menu command parameters and
 * prunes or extends child nodes. Rename and delete run under a ProjectLocker and stop with a
 * message if the lock fails or the object is missing; subclasses supply the actual deletion and
 * child synchronisation through overridable hooks. Command enablement is refreshed recursively
 * down the tree.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows.Controls;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Services;
using System.Windows;
using SolriLia;
using DmsApi.Interfaces;

namespace PwdiProjectPresentation.NodeViewModels
{
    public abstract class BaseTreeNodeWithCommandsVm : BaseTreeNodeVm
    {
        /// <summary>
        /// Menu entries for this node; the observer may append custom items to this list, and a
        /// reload repoints their parameters.
        /// </summary>
        protected List<ContextMenuItem> _contextMenuItems;
        protected IProjectHolder _ph;

        protected BaseTreeNodeWithCommandsVm(BaseTreeNodeWithCommandsVm parent, NamedObject namedObject, IProjectHolder ph)
            : base(parent, namedObject)
        {
            _ph = ph;
            // The menu is built only when there is an object for it to act on, and the reload
            // subscription needs a project holder.
            if (namedObject != null)
            {
                UpdateContextMenu();
            }
            
            if (_ph != null)
            {
                _ph.ProjectDocument.ProjectReloaded += Project_ProjectReloaded;
            }
        }

        protected BaseTreeNodeWithCommandsVm parent
        {
            get { return _parent as BaseTreeNodeWithCommandsVm; }
        }

        protected BaseTreeNodeWithCommandsVm Root
        {
            get
            {
                // Climbs the parent chain while the parent is a command-capable node; a node
                // without such a parent is its own root.
                BaseTreeNodeWithCommandsVm topNode = this;
                while (topNode.parent != null)
                {
                    topNode = topNode.parent;
                }
                return topNode;

            }
        }

        protected virtual void UpdateContextMenu()
        {
            // The observer is optional; when it is absent the list is left as is, but the change
            // notification is still raised so bindings re-read ContextMenuItems.
            if (ObservableCommand.Observer != null)
                ObservableCommand.Observer.AddCustomItemsToMenu(Object, _contextMenuItems);
            OnPropertyChanged( PropertySupport.ExtractPropertyName( () => ContextMenuItems ));
        }

        public virtual void UpdateItemView()
        {

        }

        public void RaiseUpdateContextMenu()
        {
            UpdateContextMenu();
        }

        //when project changes it sends ProjectReloaded with new project objects dictionary
        //here we delete nodes that correspond to non-existent objects and refresh names
        protected virtual void Project_ProjectReloaded(object sender, ProjectReloadedEventArgs e)
        {
            if (Object != null)
            {
                NamedObject realObject;
                //null means meant object was deleted
                e.Objects.TryGetValue(Object.Id, out realObject);

                Object = realObject;
                IsAlive = Object != null;
                
                // Separators carry no command; every other item is repointed to the reloaded
                // instance, or to null once the object is deleted.
                foreach(ContextMenuItem item in _contextMenuItems)
                {
                    if(!item.IsSeparator)
                    {
                        if (item.ItemCommand != null)
                            item.ItemCommand.Paramater = realObject;
                        item.Parameter = realObject;
                    }
                }
                
                // A dead node drops its children and notifies bindings; a live one delegates to
                // the overridable UpdateChildren, which does nothing unless a subclass overrides
                // it.
                if (!IsAlive)
                {
                    // if the node was deleted clear the children nodes 
                    if (_children != null)
                    {
                        _children.Clear();
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
                else
                {
                    if (_children != null)
                    {
                        UpdateChildren(e.Objects);
                    }
                }
            }
        }

        public virtual List<ContextMenuItem> ContextMenuItems
        {
            get { return _contextMenuItems; }
        }

        /// <summary>
        /// Syncs children when project is reloaded
        /// </summary>
        /// <typeparam name="NT">Type of children nodes ex. StepNodeVm</typeparam>
        /// <typeparam name="OT">Type of objects children represent</typeparam>
        /// <param name="actualObjects">Dictionary of named objects from project</param>
        /// <param name="realObjects">objects that are children of this.Object </param>
        protected void UpdateChildren<NT, OT>(Dictionary<Guid, NamedObject> actualObjects, IEnumerable<OT> realObjects)
            where NT: BaseTreeNodeWithCommandsVm
            where OT: NamedObject
        {
            List<BaseTreeNodeWithCommandsVm> nodesToDelete = new List<BaseTreeNodeWithCommandsVm>();
            Dictionary<Guid, NT> realChildren = new Dictionary<Guid, NT>();

            //make structure of existing nodes
            foreach (BaseTreeNodeVm child in _children)
            {
                NT childEx = child as NT;
                if (childEx != null)
                {

                    // A child is dropped when its object has left the project or is no longer
                    // among this node's objects. For example, with children A and B and
                    // realObjects B and C, A is queued for deletion, B is kept, and C is created
                    // below. Children that are not of type NT are left untouched.
                    if (!actualObjects.ContainsKey(childEx.Object.Id) || !realObjects.Any(o => o.Id == childEx.Object.Id))
                    {
                        nodesToDelete.Add(childEx);
                    }
                    else
                    {
                        realChildren[childEx.Object.Id] = childEx ;
                    }
                }
            }

            //rebuild branches
            foreach (OT item in realObjects)
            {
                if (!realChildren.ContainsKey(item.Id))
                {
                    // NT needs a constructor taking parent, object and project holder in that
                    // order, or Activator throws; new nodes are appended after the existing ones.
                    NT newChild = Activator.CreateInstance(typeof(NT), this, item, _ph) as NT;
                    _children.Add(newChild);
                }
            }

            //delete gone nodes
            foreach (BaseTreeNodeWithCommandsVm node in nodesToDelete)
            {
                _children.Remove(node);
            }
        }

        public virtual void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
        {
        }

        protected virtual Window EditorDialog
        {
            get
            {
                // An editor supplied by the observer takes priority; otherwise a RenameWindow
                // bound directly to the object is used.
                Window w = ObservableCommand.Observer != null ? ObservableCommand.Observer.GetCustomEditor(this.Object) : null;
                if (w != null)
                    return w;

                return new RenameWindow { DataContext = Object };
            }
        }

        public virtual void OnEditFinished()
        {
        }

        public virtual void SyncWithObject()
        {
        }

        public virtual void RenameCmdExecute(Object parameter)
        {
            using (ScopesLogger l = new ScopesLogger())
            {
                using (ProjectLocker locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    // Runs before the lock and object checks, so a subclass can refresh Object
                    // before it is tested for null.
                    SyncWithObject();

                    if (!locker.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Edit, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    if (Object == null)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project, LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Edit, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    
                    Window w = EditorDialog;
                    // Only an explicit OK (true) applies the edit; cancelling or closing gives
                    // false or null, and then nothing is updated.
                    if (w.ShowDialog() == true)
                    {
                        locker.NeedUpdate = true;

                        Name = Object.Name;
                        _ph.RaiseCurrentObjectUpdated(Object);

                        UpdateContextMenu();
                        UpdateItemView();

                        // Objects that sit in a folder also refresh the project browser.
                        if (Object is IWithParentFolder)
                        {
                            _ph.ProjectBrowserViewModel.Update((IWithParentFolder)Object);
                        }

                        OnEditFinished();
                    }
                }
            }
        }

        public virtual bool RenameCmdCanExecute(Object parameter)
        {
            // Both commands need only a parameter and a project holder; the lock and object checks
            // happen at execution time.
            return parameter != null && _ph != null;
        }

        public virtual void DeleteCmdExecute(Object parameter)
        {
            using( ScopesLogger l = new ScopesLogger())
            {
                using (ProjectLocker locker = new ProjectLocker(_ph.ProjectDocument))
                {

                    if (!locker.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Delete, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    if (Object == null)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project, LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Delete, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }
                    
                    // Nothing is deleted unless the user answers Yes.
                    if (Messages.Ump.Provider.MsgBox(String.Format(LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Do_you_want_to_delete____0____, Object.Name), LocalizedStrings.BaseTreeNodeWithCommandsVm_DeleteCmdExecute_Delete, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        locker.NeedUpdate = true;

                        if (HandleDeleteThisItem()) /// if false - deleted from the other side but the Delete cmd has been fired manually
                        {
                            locker.NeedUpdate = true;

                            if (_children != null)
                            {
                                _children.Clear();
                            }
                            Name = Object.Name;


                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                            _ph.RaiseCurrentObjectUpdated(Object);

                            // The parent's child list is discarded and its Children change is
                            // raised, so bindings on the parent re-read it.
                            if (_parent != null)
                            {
                                parent._children = null;
                                _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                            }
                        }
                    }
                }
            }
        }

        protected virtual bool HandleDeleteThisItem()
        {
            // The base implementation deletes nothing and returns false, which skips the UI
            // cleanup; subclasses that delete their object override it and return true.
            return false;
        }

        public virtual bool DeleteCmdCanExecute(Object parameter)
        {
            return parameter != null && _ph != null;
        }

        public virtual String ObjectType
        {
            get
            {
                if (Object != null)
                {
                    // Runtime type name of the object, or null for a node whose object is gone.
                    return Object.GetType().Name;
                }
                else
                {
                    return null;
                }
            }
        }

        public void UpdateCommandsAvailability()
        {
            // ToList takes a snapshot before CanExecuteChanged is raised on each command; the
            // refresh then recurses through every child node.
            ContextMenuItems
            .Where(itm => itm.ItemCommand != null)
            .ToList()
            .ForEach(
                itm =>
                {
                    itm.ItemCommand.RaiseCanExecuteChanged();
                });

            if (_children != null)
            {
                foreach (BaseTreeNodeWithCommandsVm child in _children)
                {
                    child.UpdateCommandsAvailability();
                }
            }
        }
    }
}
