/*
 * Tree-node view models for attribute mappings: a leaf node for each Mapping, plus two group nodes
 * that list DocumentToEnvironment and ProjectToDocument mappings. Each group node fills its
 * children lazily from the project's Mappings, filtered by type. Create and Import each take a
 * ProjectLocker first and stop with an error box if the lock fails. On success they add the
 * mapping to the project, set NeedUpdate, append a child node and raise a Children change. A leaf
 * node offers Export, Edit and Delete, and hands edit completion up to its parent group.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Util;
using System.Windows;
using PwdiProjectPresentationDms;

namespace PwdiProjectPresentation.NodeViewModels
{
    public class MappingNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Null whenever the node's Object is not a Mapping.
        /// </summary>
        private Mapping Mapping { get { return this.Object as Mapping; } }

        public MappingNodeViewModel(BaseTreeNodeWithCommandsVm parent, Mapping mapping, IProjectHolder ph)
            : base(parent, mapping, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/table.png";
        }


        /// <summary>
        /// Replaces the whole menu with Export, Edit and Delete entries, each using the node's
        /// Object as its parameter, before handing over to the base implementation.
        /// </summary>
        protected override void UpdateContextMenu()
        {
            this._contextMenuItems = new List<ContextMenuItem>(new[]{
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Export,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(ExportCanExecute, ExportCmdExecute, Object, CommandId.Export)
                },
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Edit___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Edit)
                },
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Delete,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete)
                }
            }); ;
            base.UpdateContextMenu();
        }

        /// <summary>
        /// The mapping is removed from the project first. Then every folder whose AttributeMapping
        /// points at it is cleared, so no folder keeps a reference to a mapping that is gone. The
        /// result is always true.
        /// </summary>
        protected override bool HandleDeleteThisItem()
        {
            _ph.ProjectDocument.Project.Remove(Mapping);

            foreach (var folder in _ph.ProjectDocument.Project.GetAllFolders().Where((f) => f.AttributeMapping == Mapping))
            {
                folder.AttributeMapping = null;
            }
            return true;
        }

        /// <summary>
        /// The command parameter is ignored and the node's own Mapping is exported. The mapping
        /// type chooses both the file extension and the description. For example, a
        /// ProjectToDocument mapping is offered as "projmap" with the project-mapping label, and
        /// any other type gets "docmap". An empty path means the selection was cancelled, and
        /// nothing is written.
        /// </summary>
        public void ExportCmdExecute(object parameter)
        {
            string cloudUrl;
            using (new ScopesLogger())
            {
                string localPath = DocumentUtils.SelectDocumentDestination(Mapping.Name, Mapping.Type == MappingType.DocumentToEnvironment ? "docmap" : "projmap",
                    Mapping.Type == MappingType.DocumentToEnvironment ? LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Document_mapping : LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Project_mapping,
                    out cloudUrl);
                if (string.IsNullOrEmpty(localPath))
                {
                    return;
                }
                // Only a ProjectToDocument mapping that names a Source carries its attribute
                // source along. That source is the first one in the project with that name. If
                // none matches, the list stays empty and the mapping is saved alone.
                var itemsToSave = new List<ProjectAttributesSource>();
                if (Mapping.Type == MappingType.ProjectToDocument && !string.IsNullOrEmpty(Mapping.Source))
                {
                    var src = _ph.ProjectDocument.Project.ProjectAttributesSources.FirstOrDefault((s) => s.Name == Mapping.Source);
                    if (src != null)
                    {
                        itemsToSave.Add(src);
                    }
                }
                // If a cloud destination was chosen and the write fails, that cloud document is
                // deleted. If the write succeeds, it is unlocked instead.
                if (!Mapping.ToDetachedXml(localPath, itemsToSave))
                {
                    if (!string.IsNullOrEmpty(cloudUrl))
                    {
                        Dms.Provider.Document.Delete(cloudUrl);
                    }
                    return;
                }
                if (!string.IsNullOrEmpty(cloudUrl))
                {
                    Dms.Provider.Document.UnLock(cloudUrl, true);
                }
            }
        }

        public bool ExportCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Mapping nodes are leaves, so they expose no child collection at all.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Gives the localized label for the two known mapping types and an empty string for any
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

                return "";
            }
        }

        /// <summary>
        /// Edit completion is delegated to the parent group node. For ProjectMappingsNodeViewModel,
        /// the parent decides whether to rebuild its children.
        /// </summary>
        public override void OnEditFinished()
        {
            this.parent.OnEditFinished();
        }
    }

    /// <summary>
    /// Group node for DocumentToEnvironment mappings. It has no backing object, so Object is null
    /// and so is every menu parameter.
    /// </summary>
    public class EnviromentMappingsNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        public EnviromentMappingsNodeViewModel(BaseTreeNodeWithCommandsVm parent, IProjectHolder ph)
            : base(parent, null, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/table.png";
            // The menu is built in the constructor.
            UpdateContextMenu();
        }

        protected override void UpdateContextMenu()
        {

            this._contextMenuItems = new List<ContextMenuItem>(new[]{
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Create___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateCmdCanExecute, CreateCmdExecute, Object, CommandId.Create)
                },
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Import___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(ImportCmdCanExecute, ImportCmdExecute, Object, CommandId.Import)
                }}); ;
            base.UpdateContextMenu();
        }

        /// <summary>
        /// The steps run in a fixed order: take the project lock, let the user pick a "docmap"
        /// file, parse it into a fresh Mapping, reject a duplicate Id, then add it. Each early
        /// return still disposes the locker through the using block. NeedUpdate is set only after
        /// the mapping is added.
        /// </summary>
        public void ImportCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            using (var pl = new ProjectLocker(this._ph.ProjectDocument))
            {
                if (!pl.Locked)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                string cloudUrl;
                string localPath = DocumentUtils.SelectDocument(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Select_document_mapping, "docmap",
                    LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Document_mapping,
                    out cloudUrl, true);
                if (string.IsNullOrEmpty(localPath))
                {
                    return;
                }
                var mapping = new Mapping();
                var itemsToUpdate = new List<NamedObjectSerialisable>();
                if (!mapping.FromDetachedXml(localPath, itemsToUpdate))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Incorrect_mapping_file_format, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // The Id check covers every mapping in the project, whatever its type. An Id
                // already present under either group is rejected.
                if (_ph.ProjectDocument.Project.Mappings.Any((m) => m.Id == mapping.Id))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_The_mapping_is_already_exist_in_the_project_, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                _ph.ProjectDocument.Project.Add(mapping);
                pl.NeedUpdate = true;
                _children.Add(new MappingNodeViewModel(this, mapping, _ph));
                this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
            }
        }

        public bool ImportCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// A DocumentToEnvironment mapping is created and shown in the custom editor that the
        /// Observer supplies. If none is supplied, a RenameWindow bound to the mapping is used
        /// instead.
        /// </summary>
        public void CreateCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            using (var pl = new ProjectLocker(this._ph.ProjectDocument))
            {
                if (!pl.Locked)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                var mapping = new Mapping() { Type = MappingType.DocumentToEnvironment };
                var wndd = ObservableCommand.Observer.GetCustomEditor(mapping) ?? new RenameWindow()
                {
                    Title = LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping,
                    DataContext = mapping
                };
                // Only an explicit true from the dialog commits the mapping. A false or null
                // result discards it, leaves the project unchanged and leaves NeedUpdate unset.
                if (wndd.ShowDialog() == true)
                {
                    _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateMapping);
                    _ph.ProjectDocument.Project.Add(mapping);
                    _children.Add(new MappingNodeViewModel(this, mapping, _ph));
                    pl.NeedUpdate = true;
                    this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
                }
            }

        }

        /// <summary>
        /// Creation dereferences ObservableCommand.Observer, so it is offered only when an observer
        /// is set.
        /// </summary>
        public bool CreateCmdCanExecute(object parameter)
        {
            return ObservableCommand.Observer != null;
        }

        /// <summary>
        /// The displayed name is a fixed localized string, and assignments to it are ignored.
        /// </summary>
        public override string Name
        {
            get
            {
                return LocalizedStrings.EnviromentMappingsNodeViewModel_Name_Environment_Mappings;
            }
            set { }
        }

        /// <summary>
        /// Built once, on first read. Later creates and imports append to _children directly
        /// instead of rebuilding it.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>(_ph.ProjectDocument.Project.Mappings.Where((m) => m.Type == MappingType.DocumentToEnvironment).Select((Mapping a) => new MappingNodeViewModel(this, a, _ph)));
                }
                return _children;
            }
        }
    }

    /// <summary>
    /// Group node for ProjectToDocument mappings. It mirrors the environment group but uses
    /// "projmap" files and also brings in attribute sources.
    /// </summary>
    public class ProjectMappingsNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        public ProjectMappingsNodeViewModel(BaseTreeNodeWithCommandsVm parent, IProjectHolder ph)
            : base(parent, null, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/table.png";
            UpdateContextMenu();
        }

        protected override void UpdateContextMenu()
        {

            this._contextMenuItems = new List<ContextMenuItem>(new[]{
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Create___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateCmdCanExecute, CreateCmdExecute, Object, CommandId.Create)
                },
                new ContextMenuItem()
                {
                    Name = LocalizedStrings.EnviromentMappingsNodeViewModel_UpdateContextMenu_Import___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(ImportCmdCanExecute, ImportCmdExecute, Object, CommandId.Import)
                }}); ;
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Follows the same order as the environment import. The file may also carry attribute
        /// sources, which are merged into the project before the mapping itself is added.
        /// </summary>
        public void ImportCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            using (var pl = new ProjectLocker(this._ph.ProjectDocument))
            {
                if (!pl.Locked)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                string cloudUrl;
                string localPath = DocumentUtils.SelectDocument(LocalizedStrings.ProjectMappingsNodeViewModel_ImportCmdExecute_Select_project_mapping, "projmap",
                    LocalizedStrings.MappingNodeViewModel_ExportCmdExecute_Project_mapping,
                    out cloudUrl, true);
                if (string.IsNullOrEmpty(localPath))
                {
                    return;
                }
                var mapping = new Mapping();
                var itemsToUpdate = new List<ProjectAttributesSource>();
                if (!mapping.FromDetachedXml(localPath, itemsToUpdate))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Incorrect_mapping_file_format, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                if (_ph.ProjectDocument.Project.Mappings.Any((m) => m.Id == mapping.Id))
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_The_mapping_is_already_exist_in_the_project_, LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Import_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // A source from the file is added only when the project has no source with the
                // same name, and it gets a new Guid first. For example, a file with sources "A"
                // and "B" imported into a project that already holds "A" adds only "B", with a
                // fresh Id. The existing "A" is kept as it is.
                foreach (var attSrc in itemsToUpdate)
                {
                    if (!_ph.ProjectDocument.Project.ProjectAttributesSources.Any((s) => s.Name == attSrc.Name))
                    {
                        attSrc.Id = Guid.NewGuid();
                        _ph.ProjectDocument.Project.Add(attSrc);
                    }
                }
                _ph.ProjectDocument.Project.Add(mapping);
                pl.NeedUpdate = true;
                _children.Add(new MappingNodeViewModel(this, mapping, _ph));
                this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
            }
        }

        public bool ImportCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            using (var pl = new ProjectLocker(this._ph.ProjectDocument))
            {
                if (!pl.Locked)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                // Same flow as the environment create, with the type fixed to ProjectToDocument
                // and a project-specific window title.
                var mapping = new Mapping() { Type = MappingType.ProjectToDocument };
                var wndd = ObservableCommand.Observer.GetCustomEditor(mapping) ?? new RenameWindow()
                {
                    Title = LocalizedStrings.ProjectMappingsNodeViewModel_CreateCmdExecute_Create_Mapping,
                    DataContext = mapping
                };
                if (wndd.ShowDialog() == true)
                {
                    _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateMapping);
                    _ph.ProjectDocument.Project.Add(mapping);
                    _children.Add(new MappingNodeViewModel(this, mapping, _ph));
                    pl.NeedUpdate = true;
                    this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
                }
            }

        }

        /// <summary>
        /// Only counts are compared, between the child nodes and the project's ProjectToDocument
        /// mappings. For example, 3 nodes against 2 mappings after a delete clears _children and
        /// raises a Children change, so the next read rebuilds the list from the project.
        /// </summary>
        public override void OnEditFinished()
        {
            if (_children.Count != _ph.ProjectDocument.Project.Mappings.Where((m) => m.Type == MappingType.ProjectToDocument).Count())
            {
                this._children = null;
                this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
            }
        }

        public bool CreateCmdCanExecute(object parameter)
        {
            return ObservableCommand.Observer != null;
        }

        public override string Name
        {
            get
            {
                return LocalizedStrings.ProjectMappingsNodeViewModel_Name_Project_Mappings;
            }
            // The setter does nothing, so the name cannot be changed.
            set { }
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>(_ph.ProjectDocument.Project.Mappings.Where((m) => m.Type == MappingType.ProjectToDocument).Select((Mapping a) => new MappingNodeViewModel(this, a, _ph)));
                }
                return _children;
            }
        }
    }
}
