/*
 * Provides two tree node view models for attribute sources: a group node whose children are the
 * project's ProjectAttributesSources, and a node for each single source. The group node builds its
 * child list lazily from the project. Its two create commands share one flow: lock the project,
 * gather the existing sources, browse for a new source, show the editor dialog, and on acceptance
 * add the source to both the project and the already built child list. The per-source node offers
 * edit and delete. Delete removes the source from the project. EditorDialog builds an editor
 * window over a cached list of sources and this node's own source.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using ProjectWise.Integrations.Common;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Mappings;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
    /// <summary>
    /// Project attributes sources group node view model class
    /// </summary>
    public sealed class ProjectAttributeSrcsVm : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectAttributeSrcsVm"/> class
        /// </summary>
        /// <param name="parent">Node's parent</param>
        /// <param name="ph">IProjectHolder</param>
        public ProjectAttributeSrcsVm( BaseTreeNodeWithCommandsVm parent, IProjectHolder ph ) 
            : base( parent, null, ph )
        {
            Image = "/PwdiProjectPresentation;component/Images/Attrsrc16.png";
            // The menu is built during construction, so it exists as soon as the node does.
            UpdateContextMenu();
        }

        /// <summary>
        /// Updates context menu items of node
        /// </summary>
        protected override void UpdateContextMenu()
        {
            // Both items take this.Object as parameter, which is null for this group node because
            // the constructor passes null to the base.
            this._contextMenuItems = new List<ContextMenuItem>()
            {
                new ContextMenuItem()
                { 
                    Name = LocalizedStrings.ProjectAttributeSrcsVm_UpdateContextMenu_Create_from_Work_Area___,
                    Parameter = this.Object,
                    ItemCommand = new ObservableCommand(CreateFromWorkAreaCmdCanExecute, CreateFromWorkAreaCmdExecute, this.Object, CommandId.Create)
                },

                new ContextMenuItem()
                { 
                    Name = LocalizedStrings.ProjectAttributeSrcsVm_UpdateContextMenu_Create_from_ProjectWise_Project___, 
                    Parameter = this.Object, 
                    ItemCommand = new ObservableCommand(CreateFromConnectCmdCanExecute, CreateFromConnectCmdExecute, this.Object, CommandId.Create)
                }
            };

            // Runs after _contextMenuItems has been replaced, so the base class works on the two
            // create items.
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Executes create from Work Area command
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        public void CreateFromWorkAreaCmdExecute( object parameter )
        {
            // Both disposables end with the using block, so the locker is also released on the
            // early return below.
            using( new ScopesLogger() )
            using( ProjectLocker locker = new ProjectLocker( this._ph.ProjectDocument ) )
            {
                // If the lock fails, the user is only told so and the project is left untouched.
                if( locker.Locked )
                {
                    // The existing sources are handed to the editor view model together with the
                    // new, empty source.
                    List<IAttributeSource> attrSrcs = PwAttrHelper.GetProjectAttributeSources( this._ph.ProjectDocument.Project, false );

                    // The new source gets a fresh Guid as its Id before any editing takes place.
                    ProjectAttributesSource proj = new ProjectAttributesSource { Id = Guid.NewGuid() };
                    var pvc = new ProjectAttrSourceEditorViewModel( attrSrcs, proj );
                    // The browse step runs at once, before the dialog is shown, and fills the
                    // editor view model.
                    pvc.BrowsePwCmdExecute( null );

                    // Nothing has been added yet, so leaving here changes nothing and the locker
                    // is disposed without NeedUpdate set.
                    if( !pvc.IsValidSource )
                    {
                        return;
                    }

                    var converterWindow = new ProjectAttrSourceWindow( null ) { ProjectAttrSourceEditorViewModel = pvc };

                    // ShowDialog returns a nullable bool; only an explicit true counts as
                    // acceptance.
                    if( converterWindow.ShowDialog() == true )
                    {
                        // The source added is the one held by the editor view model after editing.
                        this._ph.ProjectDocument.Project.Add( pvc.ProjectAttrSource );
                        // NeedUpdate is set only after the project has actually been changed.
                        locker.NeedUpdate = true;
                        // Appends to the existing child list so the tree shows the new source
                        // without being rebuilt.
                        this._children.Add(new ProjectAttributeSourceVm( this, pvc.ProjectAttrSource, this._ph ) );
                        // Raises a change notice for Children so bound views refresh.
                        this.OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
                    }
                }
                else
                {
                    Ump.Provider.MsgBox( LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, MessageBoxButton.OK, MessageBoxImage.Hand );
                }
            }
        }

        /// <summary>
        /// Determines whether create from Work Area command can be executed
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        /// <returns>True if command can be executed, else false</returns>
        public bool CreateFromWorkAreaCmdCanExecute( object parameter )
        {
            // Enabled only while the static ObservableCommand.Observer is set.
            return ObservableCommand.Observer != null;
        }


         /// <summary>
        /// Executes create from Connect command
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        public void CreateFromConnectCmdExecute( object parameter )
        {
            using( new ScopesLogger() )
            using( ProjectLocker locker = new ProjectLocker( this._ph.ProjectDocument ) )
            {
                if( locker.Locked )
                {
                    List<IAttributeSource> attrSrcs = PwAttrHelper.GetProjectAttributeSources( this._ph.ProjectDocument.Project, false );

                    ProjectAttributesSource proj = new ProjectAttributesSource { Id = Guid.NewGuid() };
                    var pvc = new ProjectAttrSourceEditorViewModel( attrSrcs, proj );
                    // Same flow as the Work Area command; only this browse step differs.
                    pvc.BrowseConnectCmdExecute( null );

                    if( !pvc.IsValidSource )
                    {
                        return;
                    }

                    var converterWindow = new ProjectAttrSourceWindow( null ) { ProjectAttrSourceEditorViewModel = pvc };

                    if( converterWindow.ShowDialog() == true )
                    {
                        this._ph.ProjectDocument.Project.Add( pvc.ProjectAttrSource );
                        locker.NeedUpdate = true;
                        this._children.Add(new ProjectAttributeSourceVm( this, pvc.ProjectAttrSource, this._ph ) );
                        this.OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
                    }
                }
                else
                {
                    Ump.Provider.MsgBox( LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, MessageBoxButton.OK, MessageBoxImage.Hand );
                }
            }
        }


        /// <summary>
        /// Determines whether create from Connect command can be executed
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        /// <returns>True if command can be executed, else false</returns>
        public bool CreateFromConnectCmdCanExecute( object parameter )
        {
            // Same gate as the Work Area command: the static Observer must be set.
            return ObservableCommand.Observer != null;
        }

        /// <summary>
        /// Gets or sets name of node
        /// </summary>
        public override string Name
        {
            // The name is always this localized string; the setter ignores any value it is given.
            get { return LocalizedStrings.ProjectAttributeSrcsVm_Name_Attribute_sources;  }
            set { }
        }

        /// <summary>
        /// Gets collection with child nodes
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Built on the first read only; later reads return the same collection, which the
                // create commands then extend.
                if (_children == null)
                {
                    this._children = new ObservableCollection<BaseTreeNodeVm>( 
                        this._ph.ProjectDocument.Project.ProjectAttributesSources.Select( pas => new ProjectAttributeSourceVm( this, pas, this._ph ) ) );
                }

                return _children;
            }
        }
    }

    /// <summary>
    /// Represents node connected with ProjectAttributesSource object
    /// </summary>
    public class ProjectAttributeSourceVm : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Cache for AttrSources; it stays null until that property is first read while a project
        /// is loaded.
        /// </summary>
        private IList<IAttributeSource> _attrSources = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectAttributeSourceVm"/> class
        /// </summary>
        /// <param name="parent">Node's parent</param>
        /// <param name="pas">ProjectAttributesSource object - inner object for node</param>
        /// <param name="ph">IProjectHolder</param>
        public ProjectAttributeSourceVm( BaseTreeNodeWithCommandsVm parent, ProjectAttributesSource pas, IProjectHolder ph) 
            : base( parent, pas, ph )
        {
            Image = "/PwdiProjectPresentation;component/Images/Attrsrc16.png";
        }

        /// <summary>
        /// Updates context menu items of node
        /// </summary>
        protected override void UpdateContextMenu()
        {
            // The Edit item is wired to the rename commands but carries CommandId.Edit.
            this._contextMenuItems = new List<ContextMenuItem>()
            {
                new ContextMenuItem()
                { 
                    Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Edit___, 
                    Parameter = this.Object, 
                    ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, this.Object, CommandId.Edit)
                },

                new ContextMenuItem()
                { 
                    Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Delete, 
                    Parameter = this.Object, 
                    ItemCommand = new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute, this.Object, CommandId.Delete)
                }
            };

            base.UpdateContextMenu();
        }

        /// <summary>
        /// Handles delete this item (node) command
        /// </summary>
        /// <returns> True if item was deleted</returns>
        protected override bool HandleDeleteThisItem()
        {
            // The "as" cast gives null if Object is not a ProjectAttributesSource.
            ProjectAttributesSource proj = this.Object as ProjectAttributesSource;
            this._ph.ProjectDocument.Project.Remove( proj );
            // Reports success whatever Remove did.
            return true;
        }

        /// <summary>
        /// Gets collection with attributes sources from Work Area
        /// </summary>
        private IList<IAttributeSource> AttrSources
        {
            get
            {
                // Filled once; if no project is loaded, null is returned and the next read tries
                // again.
                if( this._attrSources == null && this._ph.ProjectDocument.Project != null )
                {
                    // Each source is wrapped in a ProjectAttributesSourceVM and the list is typed
                    // as IAttributeSource.
                    this._attrSources = PwAttrHelper.GetProjectAttributeSources( this._ph.ProjectDocument.Project, false).Select( e => new ProjectAttributesSourceVM( e ) ).ToList<IAttributeSource>();
                }

                return _attrSources;
            }
        }

        /// <summary>
        /// Gets ProjectAttrSourceWindow window
        /// </summary>
        protected override Window EditorDialog
        {
            get
            {
                // Every read creates a new window with a new editor view model over the cached
                // sources and this node's source.
                return new ProjectAttrSourceWindow( null )
                {
                    ProjectAttrSourceEditorViewModel = new ProjectAttrSourceEditorViewModel( this.AttrSources, Object as ProjectAttributesSource )
                };
            }
        }
        /// <summary>
        /// Gets collection with all children nodes
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // A source node has no children, so this always returns null.
                return null;
            }
        }
    }

}
