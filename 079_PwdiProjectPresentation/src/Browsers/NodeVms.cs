/*
 * Builds the tree of view models shown by the project browser: one project root, folder nodes and
 * item nodes, all sharing one BrowserVm for their settings. Each node decides IsSelectable in its
 * constructor from the model's flags, the allowed folder roles and the repository type its folder
 * or document maps to. Children are created lazily on first access, folders first and then items
 * when ShowProjectItems is set. When the root first builds its children, it removes every branch
 * whose ContainsSelectable is false and recurses into the kept ones, which builds the children of
 * every kept node at that moment.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Converters;
using PwdiProjectPresentation.NodeViewModels;

namespace PwdiProjectPresentation.Browsers
{
    public abstract class BrowserNodeVm : BaseTreeNodeVm
    {
        /// <summary>
        /// Shared browser settings, read by constructors and again by Children when descendants are
        /// created.
        /// </summary>
        protected BrowserVm _model;

        protected BrowserNodeVm(BrowserVm model, BaseTreeNodeVm parent, NamedObject pi)
            : base(parent, pi)
        {
            _model = model;
        }

        private bool _isSelectable;

        public bool IsSelectable
        {
            get => _isSelectable;
            set
            {
                // Returning early avoids raising PropertyChanged when the value does not change.
                if (_isSelectable == value) return;
                _isSelectable = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsSelectable));
            }
        }

        /// <summary>
        /// Null until first read, then cached for the node's lifetime, so changes made later to
        /// descendants' IsSelectable are not reflected.
        /// </summary>
        private bool? _containsSelectable;

        public bool ContainsSelectable
        {
            get
            {
                // A selectable node answers at once, without building its children.
                if (IsSelectable) return true;
                if (!_containsSelectable.HasValue)
                {
                    // Reading Children builds child nodes lazily, so the first call on a
                    // non-selectable folder creates and walks its whole subtree down to the first
                    // selectable node on each path.
                    _containsSelectable = Children.Any(c => (c as BrowserNodeVm).ContainsSelectable);
                }
                return _containsSelectable.Value;
            }
        }
    }

    public class ItemNodeVm : BrowserNodeVm
    {
        private ProjectItem Pitem
        {
            get { return Object as ProjectItem; }
        }

        public ItemNodeVm(BrowserVm model, BaseTreeNodeVm parent, ProjectItem pi)
            : base(model, parent, pi)
        {
            Image = "/PwdiProjectPresentation;component/Images/attachment.png";
            // Items start selectable and are only demoted by the mapping checks below.
            IsSelectable = true;

            if (Pitem.Document != null)
            {
                // Only one of the three flags can be set, because they test the same
                // RepositoryType value.
                if (Pitem.Document.Repository.RepositoryType == RepositoryType.PW)
                    IsPwMapped = true;
                if (Pitem.Document.Repository.RepositoryType == RepositoryType.Local)
                    IsLocalMapped = true;
                if (Pitem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
                    IsProjectShareMapped = true;
                // For example, with OnlyMappedAllowed true and a document in a repository of some
                // other type, none of the flags is set, so the item cannot be chosen.
                if (model.OnlyMappedAllowed && !IsPwMapped && !IsLocalMapped && !IsProjectShareMapped)
                {
                    IsSelectable = false;
                }
            }
            else
            {
                // OnlyMappedAllowed defaults to true in BrowserVm, so by default items without a
                // document are not selectable.
                if (model.OnlyMappedAllowed)
                    IsSelectable = false;
            }
        }

        /// <summary>
        /// Items are leaves: an empty collection is created once, so ContainsSelectable on an
        /// unselectable item yields false.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                }
                return _children;
            }
        }
    }

    public class FolderNodeVm : BrowserNodeVm
    {
        private ProjectFolder Pfolder
        {
            get { return Object as ProjectFolder; }
        }

        /// <summary>
        /// Constructs Instance of the FolderNodeVm to show ProjectFolderInForm node in the TreeView
        /// </summary>
        /// <param name="model">BrowserVm model</param>
        /// <param name="parent">Parent node view model</param>
        /// <param name="pf">Project folder, to make a view model for</param>
        public FolderNodeVm(BrowserVm model, BaseTreeNodeVm parent, ProjectFolder pf)
            : base(model, parent, pf)
        {
            Image = FolderRoleToImageConverter.GetImage(pf.FolderRole);
            // A null or empty role list accepts every folder; with roles [A] and a folder of role
            // B the folder is not selectable.
            IsSelectable = _model.AllowedFolderRoles == null || _model.AllowedFolderRoles.Count == 0 ||
                           _model.AllowedFolderRoles.Contains(pf.FolderRole);

            if (Pfolder.MappedRepositoryFolder != null)
            {
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
                    IsPwMapped = true;
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
                    IsLocalMapped = true;
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
                    IsProjectShareMapped = true;

                if (model.OnlyMappedAllowed && !IsPwMapped && !IsLocalMapped && !IsProjectShareMapped)
                {
                    IsSelectable = false;
                }

                // This check applies only to mapped folders; unmapped folders are demoted only by
                // OnlyMappedAllowed.
                if (model.OnlyItemsSelectable)
                {
                    IsSelectable = false;
                }
            }
            else
            {
                if (model.OnlyMappedAllowed)
                    IsSelectable = false;
            }
        }


        /// <summary>
        /// ObservableCollection of view models for the child items, populates collection on the first call
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();

                    // Subfolders are added before items, so folders appear first under each node.
                    foreach (var f in Pfolder.Folders)
                    {
                        _children.Add(new FolderNodeVm(_model, this, f));
                    }

                    if (_model.ShowProjectItems)
                    {
                        foreach (var item in Pfolder.Items)
                        {
                            _children.Add(new ItemNodeVm(_model, this, item));
                        }
                    }
                }
                return _children;
            }
        }
    }

    public class ProjectNodeVm : BrowserNodeVm
    {
        private Project Project
        {
            get { return Object as Project; }
        }

        public ProjectNodeVm(BrowserVm model, BaseTreeNodeVm parent, Project p)
            : base(model, parent, p)
        {
            Image = "/PwdiProjectPresentation;component/Images/project.png";
            // The root itself can never be chosen; only its descendants can.
            IsSelectable = false;
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    foreach (var f in Project.Folders)
                    {
                        _children.Add(new FolderNodeVm(_model, this, f));
                    }

                    // Pruning runs once, right after the root's children are first built.
                    RemoveNonSelectableLocations(_children);
                }
                return _children;
            }
        }

        private void RemoveNonSelectableLocations(ObservableCollection<BaseTreeNodeVm> locations)
        {
            // Iterating over a copy lets nodes be removed from the live collection during the
            // loop.
            foreach (var c in locations.ToList())
            {
                if (!((BrowserNodeVm) c).ContainsSelectable)
                {
                    locations.Remove(c);
                }
                else
                {
                    // Reading c.Children here builds that node's children, whose unselectable
                    // branches are then pruned the same way.
                    RemoveNonSelectableLocations(c.Children);
                }
            }
        }
    }
}
