/*
 * Node view models for a project tree. TreeNodeViewBase keeps name, expanded and selected state
 * with change notification, plus a version string that is computed lazily. TreeNodeView stands for
 * one data shortcut type of a project and caches its shortcut count, clearing the cache when the
 * project reports a DatashortcutsCount change. ProjectNodeView is the root and builds its children
 * once: from the project's folders when the ShowFolders setting is on and folders exist, otherwise
 * as one type node per DataShortcutType. FolderNodeView narrows shortcuts and counts to one
 * project folder and lists its subfolders.
 */
using CivilDataShortcut;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;

namespace Bentley.DSProjectEditor
{
    public class TreeNodeViewBase : PropertyObservable
    {
        public TreeNodeViewBase()
        {

        }

        private string _name;
        private bool _isExpanded;
        private bool _isSelected;
        private string _objectVersion;

        public string Name
        {
            get { return _name; }
            set
            {
                // Setters return early on an unchanged value, so PropertyChanged fires only on
                // real changes.
                if (_name == value)
                    return;

                _name = value;

                OnPropertyChanged(PropertySupport.ExtractPropertyName<string>(() => Name));
            }
        }
        public string ToolTip { get; set; }
        public bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                if (value == _isExpanded)
                    return;

                _isExpanded = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsExpanded));
            }
        }
        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                if (value == _isSelected)
                    return;

                _isSelected = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsSelected));
            }
        }
        public virtual bool IsVisible
        {
            get { return true; }
        }

        /// <summary>
        /// The version is fetched once through GetObjectVersion and cached. A null result is not
        /// cached and is fetched again on the next read.
        /// </summary>
        protected string ObjectVersion
        {
            get
            {
                if (_objectVersion == null)
                    _objectVersion = GetObjectVersion();
                return _objectVersion;
            }
        }

        protected virtual string GetObjectVersion()
        {
            // The base returns an empty string, so IsVersion is false unless a subclass supplies a
            // version name.
            return string.Empty;
        }

        public bool IsVersion
        {
            get { return !string.IsNullOrEmpty(ObjectVersion); }
        }

        /// <summary>
        /// IsVisible is computed, so callers raise this when its inputs change to make bindings
        /// re-read it.
        /// </summary>
        public void RaiseVisibleChanged()
        {
            OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsVisible));
        }

    }
    public class TreeNodeView : TreeNodeViewBase
    {
        private ProjectViewModel _projectModel;
        private bool _isPopupOpened;
        /// <summary>
        /// Cached count, where null means it has not been computed yet or was invalidated.
        /// </summary>
        private int? _shortcutsCount;

        public ProjectEditorViewModel ProjectEditorViewModel { get; set; }
        public ProjectViewModel ProjectModel
        {
            get { return _projectModel; }
            set
            {
                // Subscribing lets count changes in the project invalidate this node's cached
                // ShortcutsCount. Assigning null only stores the value.
                _projectModel = value;
                if (_projectModel != null)
                {
                    _projectModel.PropertyChanged += projectModel_PropertyChanged;
                    OnPropertyChanged(PropertySupport.ExtractPropertyName<int?>(() => ShortcutsCount));
                }
            }
        }

        private void projectModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only a DatashortcutsCount change clears the cache, and the next ShortcutsCount read
            // recounts.
            if (e.PropertyName == PropertySupport.ExtractPropertyName<int>(() => ProjectModel.DatashortcutsCount))
            {
                _shortcutsCount = null;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<int?>(() => ShortcutsCount));
            }
        }

        public DataShortcutType NodeType { get; set; }
        public bool IsProjectNode { get { return NodeType == DataShortcutType.CivilProject; } }
        public virtual bool IsDatashortcutTypeNode { get { return NodeType != DataShortcutType.CivilProject; } }
        /// <summary>
        /// The &amp;&amp; keeps ProjectModel from being read for non-project nodes.
        /// </summary>
        public bool IsReadOnlyProjectNode { get { return IsProjectNode && ProjectModel.IsReadOnly; } }
        public bool IsPopupOpened
        {
            get { return _isPopupOpened; }
            set
            {
                if (value == _isPopupOpened)
                    return;

                _isPopupOpened = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsPopupOpened));
            }
        }
        /// <summary>
        /// Plain type nodes are leaves, and subclasses override this to supply child nodes.
        /// </summary>
        public virtual List<TreeNodeView> Children { get { return null; } }
        public virtual int? ShortcutsCount
        {
            get
            {
                // Counts the project items of this node's type, so 3 items of NodeType among 5
                // gives 3. While ProjectModel is null the result stays null and nothing is cached.
                if (!_shortcutsCount.HasValue && ProjectModel != null)
                    _shortcutsCount = ProjectModel.Project.Items.Count(i => i.Type == NodeType);
                return _shortcutsCount;
            }
        }

        /// <summary>
        /// Raises change notifications for the three properties that depend on ProjectModel, so
        /// bindings re-read them.
        /// </summary>
        public void RaisePropertiesChanged()
        {
            OnPropertyChanged(PropertySupport.ExtractPropertyName<bool>(() => IsReadOnlyProjectNode));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<ProjectViewModel>(() => ProjectModel));
            OnPropertyChanged(PropertySupport.ExtractPropertyName<int?>(() => ShortcutsCount));
        }

        /// <summary>
        /// Builds a new filtered list on each read, keeping the project's view models whose
        /// shortcut type equals NodeType. ProjectModel must be set.
        /// </summary>
        public virtual List<DatashortcutViewModel> DataShortcuts
        {
            get
            {
                return ProjectModel.DataShortcutViewModels
                    .Where(ds => ds.DataShortcut.Type == NodeType)
                    .ToList();
            }
        }

        /// <summary>
        /// Forces a recount on the next ShortcutsCount read and tells bindings to re-read it.
        /// </summary>
        public void ResetItemsCount()
        {
            _shortcutsCount = null;

            OnPropertyChanged(PropertySupport.ExtractPropertyName<int?>(() => ShortcutsCount));
        }

        /// <summary>
        /// A type node accepts only shortcuts of its own type.
        /// </summary>
        public virtual bool IsCompatible(DataShortcut ds)
        {
            return ds.Type == NodeType;
        }

        public virtual bool IsNamedFolder { get { return false; } }

        public virtual bool ChildrenCountVisible { get { return true; } }
    }
    public class ProjectNodeView : TreeNodeView
    {
        /// <summary>
        /// Built on the first read of Children and kept until ResetChildren.
        /// </summary>
        private List<TreeNodeView> _children;

        public override List<TreeNodeView> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new List<TreeNodeView>();
                    // Folder mode needs both the ShowFolders setting and at least one project
                    // folder. Otherwise the else branch builds flat type nodes.
                    if (Properties.Settings.Default.ShowFolders && ProjectModel.Project.Folders.Any())
                    {
                        // Group node shared by every folder that has an alignment type, created
                        // along with the first such folder.
                        FolderNodeView csr = null;
                        foreach (var folder in ProjectModel.Project.Folders)
                        {
                            if (folder.RootFolderAlignmentType == AlignmentType.Undefined)
                            {
                                // Folders without an alignment type become top-level nodes named
                                // after their root type, and a root type of CivilProject is
                                // skipped.
                                if (folder.RootFolderType != DataShortcutType.CivilProject)
                                    _children.Add(new FolderNodeView
                                    {
                                        ProjectModel = ProjectModel,
                                        NodeType = folder.RootFolderType,
                                        Name = DatashortcutTypeToStringConverter.Convert(folder.RootFolderType),
                                        ProjectEditorViewModel = ProjectEditorViewModel,
                                        Folder = folder
                                    });
                            }
                            else
                            {
                                if (csr == null)
                                {
                                    csr = new FolderNodeView
                                    {
                                        ProjectModel = ProjectModel,
                                        NodeType = folder.RootFolderType,
                                        Name = DatashortcutTypeToStringConverter.Convert(folder.RootFolderType),
                                        ProjectEditorViewModel = ProjectEditorViewModel,
                                        Folder = folder
                                    };
                                    // Presetting an empty list stops the group node from building
                                    // children out of its own Folder.Folders, so it holds only the
                                    // alignment folder nodes added below.
                                    csr.SetChildren(new List<TreeNodeView>());
                                    _children.Add(csr);

                                }
                                // Each alignment-typed folder becomes a child of the group node,
                                // named after its alignment type. Example: folders F1 (no
                                // alignment type), F2 and F3 (alignment types set) give F1's node,
                                // the group holding F2 and F3, and then the two fixed nodes below,
                                // for four top-level children.
                                csr.Children.Add(new FolderNodeView
                                {
                                    ProjectModel = ProjectModel,
                                    NodeType = folder.RootFolderType,
                                    Name = DatashortcutTypeToStringConverter.Convert(folder.RootFolderAlignmentType),
                                    ProjectEditorViewModel = ProjectEditorViewModel,
                                    Folder = folder,
                                });
                            }

                        }
                        // The Alignments and SuperElevation nodes have no Folder, so they fall
                        // back to type-based shortcut lists, counts and compatibility.
                        _children.Add(new FolderNodeView
                        {
                            ProjectModel = ProjectModel,
                            NodeType = CivilDataShortcut.DataShortcutType.Alignments,
                            Name = DatashortcutTypeToStringConverter.Convert(CivilDataShortcut.DataShortcutType.Alignments),
                            ProjectEditorViewModel = ProjectEditorViewModel,
                        });
                        _children.Add(new FolderNodeView
                        {
                            ProjectModel = ProjectModel,
                            NodeType = CivilDataShortcut.DataShortcutType.SuperElevation,
                            Name = DatashortcutTypeToStringConverter.Convert(CivilDataShortcut.DataShortcutType.SuperElevation),
                            ProjectEditorViewModel = ProjectEditorViewModel,
                        });
                    }
                    else
                    {
                        // One plain type node per enum value, in enum order, leaving out
                        // CivilProject.
                        foreach (DataShortcutType type in Enum.GetValues(typeof(DataShortcutType)))
                        {
                            if (type != DataShortcutType.CivilProject)
                                _children.Add(new TreeNodeView()
                                {
                                    ProjectModel = ProjectModel,
                                    NodeType = type,
                                    Name = DatashortcutTypeToStringConverter.Convert(type),
                                    ProjectEditorViewModel = ProjectEditorViewModel
                                });
                        }
                    }
                }
                return _children;
            }
        }

        /// <summary>
        /// Drops the cached children and notifies, so the next read rebuilds the tree from the
        /// current settings and folders.
        /// </summary>
        public void ResetChildren()
        {
            _children = null;

            OnPropertyChanged(PropertySupport.ExtractPropertyName<List<TreeNodeView>>(() => Children));
        }

        /// <summary>
        /// The project node accepts shortcuts of any type.
        /// </summary>
        public override bool IsCompatible(DataShortcut ds)
        {
            return true;
        }

        public override bool IsDatashortcutTypeNode
        {
            get { return false; }
        }
        /// <summary>
        /// The root lists every shortcut view model of the project, unfiltered.
        /// </summary>
        public override List<DatashortcutViewModel> DataShortcuts
        {
            get
            {
                return ProjectModel.DataShortcutViewModels;
            }
        }

        public override bool ChildrenCountVisible
        {
            get { return false; }
        }

        /// <summary>
        /// A non-empty version name for the project's ODMA id marks this node as a version through
        /// IsVersion.
        /// </summary>
        protected override string GetObjectVersion()
        {
            return DatashortcutExtenstions.GetVersionName(ProjectModel.Project.ODMAID);
        }

        public override bool IsVisible
        {
            get
            {
                // Version nodes are hidden only while the editor's HideUsageByVersions is on, and
                // ProjectEditorViewModel must be set.
                if (ProjectEditorViewModel.HideUsageByVersions && IsVersion)
                    return false;

                return true;
            }
        }
    }
    public class FolderNodeView : TreeNodeView
    {
        private List<TreeNodeView> _children;

        /// <summary>
        /// Null for the fixed type nodes, in which case the node behaves like a plain TreeNodeView.
        /// </summary>
        public CivilDataShortcut.ProjectFolder Folder { get; set; }

        public override List<TreeNodeView> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new List<TreeNodeView>();
                    // Without a Folder the node has no children. Otherwise each subfolder becomes
                    // a node named and tooltipped with its folder name, built once.
                    if (Folder != null)
                        foreach (var folder in Folder.Folders)
                        {
                            _children.Add(new FolderNodeView
                            {
                                ProjectModel = ProjectModel,
                                NodeType = folder.RootFolderType,
                                Name = folder.Name,
                                ProjectEditorViewModel = ProjectEditorViewModel,
                                Folder = folder,
                                ToolTip = folder.Name
                            });
                        }
                }
                return _children;
            }
        }

        public override List<DatashortcutViewModel> DataShortcuts
        {
            get
            {
                if (Folder == null)
                    return base.DataShortcuts;

                // Shortcuts are matched by the folder they belong to, not by type.
                return ProjectModel.DataShortcutViewModels
                    .Where(ds => ds.DataShortcut.Folder == Folder)
                    .ToList();
            }
        }
        /// <summary>
        /// Replaces the cached children and notifies bindings. ProjectNodeView uses it to give the
        /// alignment group node its own list.
        /// </summary>
        public void SetChildren(List<TreeNodeView> children)
        {
            _children = children;

            OnPropertyChanged(PropertySupport.ExtractPropertyName<List<TreeNodeView>>(() => Children));
        }

        public override int? ShortcutsCount
        {
            get
            {
                if (Folder == null)
                    return base.ShortcutsCount;

                // Taken straight from the folder's shortcut collection on every read, without
                // caching or type filtering.
                return Folder.DataShortcuts.Count;
            }
        }

        public override bool IsCompatible(DataShortcut ds)
        {
            if (Folder == null)
                return NodeType == ds.Type;
            // With a Folder, a shortcut fits only if both its type and its alignment type equal
            // the folder's root values.
            return ds.Type == Folder.RootFolderType && ds.AlignmentType == Folder.RootFolderAlignmentType;
        }

        public override bool IsNamedFolder
        {
            // Only a folder with a non-empty name counts as named, and such nodes are not treated
            // as type nodes.
            get { return Folder != null && !string.IsNullOrEmpty(Folder.Name); }
        }

        public override bool IsDatashortcutTypeNode
        {
            get { return !IsNamedFolder; }
        }
    }
}
