/*
 * Tree-node view models for the mappings of a project document: a leaf node per mapping offers
 * export, edit and delete, and two folder nodes list the document-to-environment and
 * project-to-document mappings and offer create and import. Each folder builds its children lazily
 * from the project's Mappings filtered by type. After a create or import it appends a new leaf to
 * _children and raises a change for Children. Create and import run inside a ProjectLocker, return
 * with a message box when Locked is false, and set NeedUpdate once the mapping is added.
 * Project-to-document mappings also carry ProjectAttributesSource entries, matched by name on
 * export, import and delete. ContextMenuItem is the bindable command/parameter pair behind each
 * menu entry.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentationDms;
using ProjectWise.Integrations.Common.Utils;

namespace PwdiProjectPresentation.NodeViewModels
{
    /// <summary>
    /// Leaf node for a single Mapping, which the base class keeps in Object; it has no children and
    /// forwards edit completion to its folder.
    /// </summary>
    public sealed class MappingNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// The as-cast yields null when Object holds something other than a Mapping, so every
        /// member below assumes the node was built with a Mapping.
        /// </summary>
        private Mapping Mapping
        {
            get { return Object as Mapping; }
        }

        public MappingNodeViewModel(BaseTreeNodeWithCommandsVm parent, Mapping mapping, IProjectHolder ph) : base(parent, mapping, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/table.png";
            // Building the menu in the constructor means the node exposes its export, edit and
            // delete entries as soon as it exists.
            UpdateContextMenu();
        }

        protected override void UpdateContextMenu()
        {
            // Each command gets the node's Object as its parameter and a CommandId, so the same
            // mapping reaches both the can-execute and execute delegates.
            _contextMenuItems = new List<ContextMenuItem>
            {
                new ContextMenuItem { Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Export, Parameter = Object, ItemCommand = new ObservableCommand(ExportCanExecute, ExportCmdExecute, Object, CommandId.Export)},
                new ContextMenuItem { Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Edit___, Parameter = Object, ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Edit)},
                new ContextMenuItem { Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Delete, Parameter = Object, ItemCommand =  new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete)},
            };
            // The base call runs after _contextMenuItems is assigned, so it sees this three-item
            // list rather than an older one.
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Removes the mapping from the project, and for a project-to-document mapping also removes
        /// its attribute source when no other mapping names the same Source. For example, with
        /// mappings A and B both using source "S", deleting A keeps "S", and a later delete of B
        /// removes it. It returns true to report that the item was handled.
        /// </summary>
        protected override bool HandleDeleteThisItem()
        {
            // Other mappings are found by a different Id, so this check gives the same answer
            // whether it runs before or after the mapping is removed.
            if (Mapping.Type == MappingType.ProjectToDocument && !_ph.ProjectDocument.Project.Mappings.Where(m => m.Id != Mapping.Id && m.Source == Mapping.Source).ToList().Any())
            {
                _ph.ProjectDocument.Project.Remove(_ph.ProjectDocument.Project.ProjectAttributesSources.FirstOrDefault(s => s.Name == Mapping.Source));
            }
            _ph.ProjectDocument.Project.Remove(Mapping);

            // Folders that point at this mapping are found by reference equality and have their
            // AttributeMapping cleared, so no folder keeps a mapping that is no longer in the
            // project.
            foreach (ProjectFolder attMapFold in _ph.ProjectDocument.Project.GetAllFolders().Where(f => f.AttributeMapping == Mapping))
            {
                attMapFold.AttributeMapping = null;
            }
            return true;
        }

        /// <summary>
        /// Asks for a destination document, then writes the mapping to it as detached XML. A
        /// document-to-environment mapping uses the "docmap" type and any other type uses
        /// "projmap". oldVersionOfMap receives the identifier of an existing document being
        /// replaced, if any.
        /// </summary>
        public void ExportCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                string oldVersionOfMap;
                var selectedDoc = DocumentUtils.SelectDocumentDestination(Mapping.Name, Mapping.Type == MappingType.DocumentToEnvironment ? "docmap" : "projmap", Mapping.Type == MappingType.DocumentToEnvironment ? LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Document_mapping : LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Project_mapping, out oldVersionOfMap);
                // An empty selection means the user cancelled, so nothing is written.
                if (string.IsNullOrEmpty(selectedDoc)) return;
                
                var projectAttributesSources = new List<ProjectAttributesSource>();
                // Only project-to-document mappings with a named source export that source. The
                // source's ConnectedProjectId is copied into the live Mapping's SourceObjectId
                // before serialising, so the file records which connected project it came from.
                if (Mapping.Type == MappingType.ProjectToDocument && !string.IsNullOrEmpty(Mapping.Source))
                {
                    var source = _ph.ProjectDocument.Project.ProjectAttributesSources.FirstOrDefault(s => s.Name == Mapping.Source);
                    if (source != null)
                    {
                        Mapping.SourceObjectId = source.ConnectedProjectId;
                        projectAttributesSources.Add(source);
                    }
                }
                
                bool success = Mapping.ToDetachedXml(selectedDoc, projectAttributesSources);
                if (!success)
                {
                    if (!string.IsNullOrEmpty(oldVersionOfMap)) Dms.Provider.Document.Delete(oldVersionOfMap);
                    return;
                }

                if (!string.IsNullOrEmpty(oldVersionOfMap)) Dms.Provider.Document.UnLock(oldVersionOfMap, true);
            }
        }

        public bool ExportCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Returning null marks this node as a leaf with nothing to expand.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get { return null; }
        }

        /// <summary>
        /// Gives a localized label for the two known mapping types and an empty string for any
        /// other type.
        /// </summary>
        public string MappingTypeName
        {
            get
            {
                if (Mapping.Type == MappingType.DocumentToEnvironment)
                {
                    return LocalizedStrings.MappingNodeViewModel_MappingTypeName_Document_to_Environment_mapping;
                }

                if (Mapping.Type == MappingType.ProjectToDocument)
                {
                    return LocalizedStrings.MappingNodeViewModel_MappingTypeName_Project_to_document_mapping;
                }

                return @"";
            }
        }

        public override void OnEditFinished()
        {
            // Passing the event up lets the folder compare its child count with the project's
            // mappings and rebuild the list if they differ.
            parent.OnEditFinished();
        }
    }

    /// <summary>
    /// Folder node listing the DocumentToEnvironment mappings. It wraps no object (null is passed
    /// to the base), so its menu parameters are null.
    /// </summary>
    public sealed class EnviromentMappingsNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        public EnviromentMappingsNodeViewModel(BaseTreeNodeWithCommandsVm parent, IProjectHolder ph) : base(parent, null, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/table.png";
            UpdateContextMenu();
        }

        protected override void UpdateContextMenu()
        {
            _contextMenuItems = new List<ContextMenuItem>
            {
                new ContextMenuItem { Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Create___, Parameter = Object, ItemCommand = new ObservableCommand(CreateCmdCanExecute, CreateCmdExecute, Object, CommandId.Create)},
                new ContextMenuItem { Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Import___, Parameter = Object, ItemCommand = new ObservableCommand(ImportCmdCanExecute, ImportCmdExecute, Object, CommandId.Import)},
            };
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Import flow: lock the project, pick a "docmap" document, deserialise it into a new
        /// Mapping, and reject it if a mapping of the same Type and Name already exists. It then
        /// gives the mapping a fresh Id until that Id is unused, and adds it to the project and the
        /// tree. Each failure shows a message box and returns before anything is added.
        /// </summary>
        public void ImportCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (var projectLocker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!projectLocker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    string oldverMap;
                    string selectedDoc = DocumentUtils.SelectDocument(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Select_document_mapping, "docmap", LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Document_mapping, out oldverMap, true);
                    if (string.IsNullOrEmpty(selectedDoc)) return;

                    var import = new Mapping();
                    var projectAttributesSources = new List<NamedObjectSerialisable>();
                    // Any sources read from the file go into a NamedObjectSerialisable list that
                    // is not used afterwards; only the mapping itself is imported here.
                    bool success = import.FromDetachedXml<NamedObjectSerialisable>(selectedDoc, projectAttributesSources);
                    if (!success)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Incorrect_mapping_file_format, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // String.Equals is ordinal and case-sensitive, so "Map1" and "map1" count as
                    // different names. The Type compared is the one read from the file, not this
                    // folder's type.
                    if (_ph.ProjectDocument.Project.Mappings.Any(m => import.Type == m.Type && String.Equals(import.Name, m.Name)))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_The_mapping_is_already_exist_in_the_project_, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;
                    }
                    while (_ph.ProjectDocument.Project.Mappings.Any(m => m.Id == import.Id)) import.Id = Guid.NewGuid();

                    // The project is changed first, then NeedUpdate is set so the locker knows
                    // there is something to write back when it is disposed at the end of the using
                    // block.
                    _ph.ProjectDocument.Project.Add(import);
                    projectLocker.NeedUpdate = true;
                    // The new leaf is appended to the list that the Children getter built, and the
                    // Children change notification lets a bound tree refresh.
                    _children.Add(new MappingNodeViewModel(this, import, _ph));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                }
            }
        }

        public bool ImportCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Creates an empty DocumentToEnvironment mapping and edits it in the observer's custom
        /// editor, or in a RenameWindow bound to the mapping if no editor is returned. The mapping
        /// is added, tracked and shown only when the dialog returns true; on cancel the project is
        /// left untouched and NeedUpdate stays unset.
        /// </summary>
        public void CreateCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (var projectLocker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!projectLocker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    Mapping mapping = new Mapping { Type = MappingType.DocumentToEnvironment, };
                    Window window = ObservableCommand.Observer.GetCustomEditor(mapping) ??
                                    new RenameWindow { Title = LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, DataContext = mapping };
                    if (window.ShowDialog() == true)
                    {
                        _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateMapping);
                        _ph.ProjectDocument.Project.Add(mapping);
                        _children.Add(new MappingNodeViewModel(this, mapping, _ph));
                        projectLocker.NeedUpdate = true;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
            }
        }

        /// <summary>
        /// Create dereferences ObservableCommand.Observer to get an editor, so the command is only
        /// enabled while an observer is set.
        /// </summary>
        public bool CreateCmdCanExecute(object parameter)
        {
            return ObservableCommand.Observer != null;
        }

        /// <summary>
        /// The display name is a fixed localized string, and the empty setter drops any rename
        /// coming from bindings.
        /// </summary>
        public override string Name
        {
            get { return LocalizedStrings.EnviromentMappingsNodeViewModel_Name_Environment_Mappings; }
            set { }
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Children are built on first access only; later reads return the same collection
                // until something sets _children back to null.
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>(
                                   from a
                                       in _ph.ProjectDocument.Project.Mappings.Where(m => m.Type == MappingType.DocumentToEnvironment)
                                   select new MappingNodeViewModel(this, a, _ph));
                }
                return _children;
            }
        }
    }

    /// <summary>
    /// Folder node listing the ProjectToDocument mappings. Unlike the environment folder, its
    /// import also brings in attribute sources and it rebuilds its children after edits.
    /// </summary>
    public sealed class ProjectMappingsNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        public ProjectMappingsNodeViewModel(BaseTreeNodeWithCommandsVm parent, IProjectHolder ph) : base(parent, null, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/table.png";
            UpdateContextMenu();
        }

        protected override void UpdateContextMenu()
        {
            _contextMenuItems = new List<ContextMenuItem>
            {
                new ContextMenuItem { Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Create___, Parameter = Object, ItemCommand = new ObservableCommand(CreateCmdCanExecute, CreateCmdExecute, Object, CommandId.Create)},
                new ContextMenuItem { Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Import___, Parameter = Object, ItemCommand = new ObservableCommand(ImportCmdCanExecute, ImportCmdExecute, Object, CommandId.Import)},
            };
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Same as the environment import, but for "projmap" documents. The ProjectAttributesSource
        /// entries read from the file are merged into the project before the mapping is added.
        /// </summary>
        public void ImportCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (var projectLocker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!projectLocker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    string oldverMap;
                    string selectedDoc = DocumentUtils.SelectDocument(LocalizedStrings.ProjectMappingsNodeViewModel_ImportCmdExecute_Select_project_mapping, "projmap", LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Project_mapping, out oldverMap, true);
                    if (string.IsNullOrEmpty(selectedDoc)) return;

                    var import = new Mapping();
                    var projectAttributesSources = new List<ProjectAttributesSource>();
                    bool success = import.FromDetachedXml<ProjectAttributesSource>(selectedDoc, projectAttributesSources);
                    if (!success)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Incorrect_mapping_file_format, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    if (_ph.ProjectDocument.Project.Mappings.Any(m => import.Type == m.Type && String.Equals(import.Name, m.Name)))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_The_mapping_is_already_exist_in_the_project_, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;
                    }

                    while (_ph.ProjectDocument.Project.Mappings.Any(m => m.Id == import.Id)) import.Id = Guid.NewGuid();

                    // Add missing ProjectAttributesSources
                    foreach (ProjectAttributesSource attSrc in projectAttributesSources)
                    {
                        // Sources are matched by Name. When the project already has a source with
                        // that name, the existing one is kept and the imported copy is ignored.
                        ProjectAttributesSource oriAttSrc = _ph.ProjectDocument.Project.ProjectAttributesSources.FirstOrDefault(s => s.Name == attSrc.Name);
                        if (oriAttSrc == null)
                        {
                            // The prompt appears only when the project has a ConnectProjectId that
                            // differs, ignoring case, from the imported source's. If the project
                            // has no ConnectProjectId, the imported connection is kept without
                            // asking.
                            if (!string.IsNullOrEmpty(_ph.ProjectDocument.Project.ConnectProjectId) && !_ph.ProjectDocument.Project.ConnectProjectId.Equals(attSrc.ConnectedProjectId, StringComparison.OrdinalIgnoreCase) &&
                                MessageBoxResult.Yes == Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_ProjectWise_project_used_in_imported_mapping_source_is_different, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Mapping, MessageBoxButton.YesNo, MessageBoxImage.Question))
                            {
                                // Set the connect project to the project of current phase
                                attSrc.ConnectedProjectId = _ph.ProjectDocument.Project.ConnectProjectId;
                                attSrc.ConnectedProjectName = _ph.ProjectDocument.Project.ConnectProjectName;
                            }
                            // A new Id is given to each added source so it cannot collide with an
                            // Id already in the project.
                            attSrc.Id = Guid.NewGuid();
                            _ph.ProjectDocument.Project.Add(attSrc);
                        }
                    }

                    // If the mapping's own Source still has no matching source after the merge,
                    // the user must answer Yes to continue; any other answer returns before the
                    // mapping is added.
                    if (_ph.ProjectDocument.Project.ProjectAttributesSources.FirstOrDefault(s => s.Name == import.Source) == null)
                    {
                        if (MessageBoxResult.Yes != Ump.Provider.MsgBox(String.Format(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Mapping_source_0_does_not_exist, import.Source), LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.YesNo, MessageBoxImage.Warning))
                        {
                            return;
                        }
                    }

                    _ph.ProjectDocument.Project.Add(import);
                    projectLocker.NeedUpdate = true;
                    _children.Add(new MappingNodeViewModel(this, import, _ph));
                    OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                }
            }
        }

        public bool ImportCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (var projectLocker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!projectLocker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // Same create flow as the environment folder, with the type fixed to
                    // ProjectToDocument and its own dialog title.
                    Mapping mapping = new Mapping { Type = MappingType.ProjectToDocument, };
                    Window window = ObservableCommand.Observer.GetCustomEditor(mapping) ??
                                    new RenameWindow { Title = LocalizedStrings.ProjectMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, DataContext = mapping };
                    if (window.ShowDialog() == true)
                    {
                        _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateMapping);
                        _ph.ProjectDocument.Project.Add(mapping);
                        _children.Add(new MappingNodeViewModel(this, mapping, _ph));
                        projectLocker.NeedUpdate = true;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the children when their count no longer matches the number of ProjectToDocument
        /// mappings in the project. For example, with 3 nodes and one mapping deleted (2 left),
        /// _children is set to null and the Children change makes the getter rebuild from the
        /// project.
        /// </summary>
        public override void OnEditFinished()
        {
            if (_children.Count != _ph.ProjectDocument.Project.Mappings.Count(m => m.Type == MappingType.ProjectToDocument))
            {
                _children = null;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
            }
        }

        public bool CreateCmdCanExecute(object parameter)
        {
            return ObservableCommand.Observer != null;
        }

        public override string Name
        {
            get { return LocalizedStrings.ProjectMappingsNodeViewModel_Name_Project_Mappings; }
            set { }
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Built on first access, and again after OnEditFinished clears _children.
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>(
                                   from a
                                       in _ph.ProjectDocument.Project.Mappings.Where(m => m.Type == MappingType.ProjectToDocument)
                                   select new MappingNodeViewModel(this, a, _ph));
                }
                return _children;
            }
        }
    }

    /// <summary>
    /// One entry of a node's context menu. It is either a separator or a command item whose enabled
    /// state comes from its command's CanExecute for the bound Parameter.
    /// </summary>
    public class ContextMenuItem : PropertyObservable
    {
        private ObservableCommand _command;
        private NamedObject _parameter;

        public ContextMenuItem()
        {
            // Items are visible unless something sets IsVisible to false.
            IsVisible = true;
        }

        public ObservableCommand ItemCommand
        {
            get => _command;
            // Changing the command also raises a change for Parameter (and the Parameter setter
            // does the reverse), so bindings that use both refresh together. Setting the same
            // reference again raises nothing.
            set
            {
                if (value == _command) return;
                _command = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemCommand));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Parameter));
            }
        }

        public string Name { get; set; }

        public NamedObject Parameter
        {
            set
            {
                if (value == _parameter) return;
                _parameter = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Parameter));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ItemCommand));
            }
            get => _parameter;
        }

        /// <summary>
        /// The private setter means IsSeparator can only be set from inside this class, as the
        /// Separator field does.
        /// </summary>
        public bool IsSeparator { get; private set; }
        public bool IsCommandItem => !IsSeparator;

        public List<ContextMenuItem> SubItems { get; set; }

        public bool IsVisible { get; set; }

        /// <summary>
        /// False for separators and for items without a command; otherwise it asks the command with
        /// the current Parameter. It raises no change notification of its own.
        /// </summary>
        public bool IsEnabled => IsCommandItem && ItemCommand != null && ItemCommand.CanExecute(Parameter);

        /// <summary>
        /// A single shared instance that every menu can insert wherever a separator is needed.
        /// </summary>
        public static ContextMenuItem Separator = new ContextMenuItem { IsSeparator = true };
    }
}
