/*
 * Tree node view models that show a project's locations, assets, systems, components and component
 * types, each wrapping one model object held in the base class's Object. Container nodes build
 * their child nodes from a project collection, either in the constructor or on first read of
 * Children, and resync them through UpdateChildren with a Guid-keyed map of current objects.
 * Commands reach the tree through context menu lists built in UpdateContextMenu before the base
 * call. Every create command runs in the same order: lock the project document, show an error box
 * and stop if the lock fails, show a modal editor, and only on confirmation track the feature, add
 * the object to the model, append a child node, set NeedUpdate and raise a change for Children.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using System.Windows;

using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	/// <summary>
	/// Container node listing the project's locations; its children are built in the constructor,
	/// so Children is set from construction on.
	/// </summary>
	public class ProjectLocationConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public ProjectLocationConainerNodeViewModel(BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph )
			: base(parent, p, ph )
		{
			Name = LocalizedStrings.AssetLocationConainerNodeViewModel_AssetLocationConainerNodeViewModel_Locations;
			Image = "/PwdiProjectPresentation;component/Images/location.png";
			// Project casts Object, which the base constructor received as p; one
			// LocationNodeViewModel is made per existing location, in collection order.
			_children = new ObservableCollection<BaseTreeNodeVm>( Project.Locations.Select( z => new LocationNodeViewModel( this, z, _ph ) ) );
		}

		/// <summary>
		/// Yields null rather than throwing when Object is not a Project, so callers that
		/// dereference it fail only at that point.
		/// </summary>
		private Project Project
		{
			get { return Object as Project; }
		}

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}
		#endregion

		#region Commands

		/// <summary>
		/// The list is replaced, not appended to, before the base call; the Create item passes null
		/// as the command's own parameter while the menu item carries Object.
		/// </summary>
		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.AssetZoneConainerNodeViewModel_UpdateContextMenu_Create___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( CreateCmdCanExecute, CreateCmdExecute, null, CommandId.Create ),
				},
			};

			base.UpdateContextMenu();
		}



		/// <summary>
		/// The locker's using block spans the whole dialog, so the project stays locked while the
		/// user edits the new location and is released on every exit path, including the early
		/// return.
		/// </summary>
		public virtual void CreateCmdExecute( object parameter )
		{
			using ( new ScopesLogger() )
			{
				using ( var locker = new ProjectLocker( _ph.ProjectDocument ) )
				{
					// On a failed lock the user gets an error box and nothing is created or
					// changed.
					if ( locker.Locked == false )
					{
						Ump.Provider.MsgBox( LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Cannot_lock_project,
					LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Create_Location, MessageBoxButton.OK, MessageBoxImage.Error );
						return;
					}

					var location = new Location();

					// let the user do something with it

					var editor = new RenameWindow { Title = LocalizedStrings.ProjectLocationConainerNodeViewModel_CreateCmdExecute_Create_Location, DataContext = location };

					// ShowDialog returns a nullable bool; only true counts, so Cancel or closing
					// the window drops the new Location without touching the project.
					if ( editor.ShowDialog() == true )
					{
						_ph.ProjectDocManager.TrackFeature( FeatureTrackingIds.CreateAsset );
						Project.Add( location );

						// Guards the append in case the collection was never created.
						if ( _children == null )
							_children = new ObservableCollection<BaseTreeNodeVm>();

						// The node is appended to the visible list directly instead of rebuilding
						// all children from Project.Locations.
						_children.Add( new LocationNodeViewModel( this, location, _ph ) );

						// Set only on the confirmed path, so a cancelled dialog leaves the
						// locker's flag as it was.
						locker.NeedUpdate = true;

						// The property name is taken from the lambda, so it follows a rename of
						// Children; the notification tells bound views the child list changed.
						OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
					}
				}
			}
		}

		/// <summary>
		/// Always true, so Create is never greyed out; a lock failure is reported only when the
		/// command runs.
		/// </summary>
		public virtual bool CreateCmdCanExecute( object parameter )
		{
			return true;
		}

		#endregion
		#region Overrides of BaseTreeNodeVm

		/// <summary>
		/// Hands the resync to the generic helper, naming LocationNodeViewModel as the node type
		/// and Location as the model type, with Project.Locations as the source list.
		/// </summary>
		public override void UpdateChildren( Dictionary<Guid, NamedObject> actualObjects )
		{
			this.UpdateChildren<LocationNodeViewModel, Location>( actualObjects, Project.Locations );
		}

		#endregion
	}



	/// <summary>
	/// Container node for the project's assets; it follows the same eager-children and create
	/// pattern as the locations container, with Asset in place of Location.
	/// </summary>
	public class ProjectAssetConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public ProjectAssetConainerNodeViewModel( BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph )
			: base( parent, p, ph )
		{
			Name = LocalizedStrings.ProjectAssetConainerNodeViewModel_ProjectAssetConainerNodeViewModel_Asset;
			Image = "/PwdiProjectPresentation;component/Images/stock.png";
			// One AssetNodeViewModel per existing asset, built at construction.
			_children = new ObservableCollection<BaseTreeNodeVm>( Project.Assets.Select( z => new AssetNodeViewModel( this, z, _ph ) ) );
		}

		private Project Project
		{
			get { return Object as Project; }
		}

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}
		#endregion

		#region Commands

		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.AssetZoneConainerNodeViewModel_UpdateContextMenu_Create___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( CreateCmdCanExecute, CreateCmdExecute, null, CommandId.Create ),
				},
			};

			base.UpdateContextMenu();
		}



		/// <summary>
		/// Same lock, dialog, add and notify sequence as location creation; the new Asset is added
		/// to the project only after the rename dialog returns true.
		/// </summary>
		public virtual void CreateCmdExecute( object parameter )
		{
			using ( new ScopesLogger() )
			{
				using ( var locker = new ProjectLocker( _ph.ProjectDocument ) )
				{
					if ( locker.Locked == false )
					{
						Ump.Provider.MsgBox( LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Cannot_lock_project,
					LocalizedStrings.ProjectAssetConainerNodeViewModel_CreateCmdExecute_Create_Asset, MessageBoxButton.OK, MessageBoxImage.Error );
						return;
					}

					var asset = new Asset();

					// let the user do something with it

					var editor = new RenameWindow { Title = LocalizedStrings.ProjectAssetConainerNodeViewModel_CreateCmdExecute_Create_Asset, DataContext = asset };

					if ( editor.ShowDialog() == true )
					{
						_ph.ProjectDocManager.TrackFeature( FeatureTrackingIds.CreateAsset );
						Project.Add( asset );

						if ( _children == null )
							_children = new ObservableCollection<BaseTreeNodeVm>();

						_children.Add( new AssetNodeViewModel( this, asset, _ph ) );

						locker.NeedUpdate = true;

						OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
					}
				}
			}
		}

		public virtual bool CreateCmdCanExecute( object parameter )
		{
			return true;
		}

		#endregion
		#region Overrides of BaseTreeNodeVm

		public override void UpdateChildren( Dictionary<Guid, NamedObject> actualObjects )
		{
			// Resyncs asset nodes against Project.Assets through the generic helper.
			this.UpdateChildren<AssetNodeViewModel, Asset>( actualObjects, Project.Assets );
		}

		#endregion


	}

	/// <summary>
	/// Node for one component type; its only child is an attachments node, made on first access.
	/// </summary>
	public class ComponentTypeNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private ComponentType ComponentType
		{
			get { return Object as ComponentType; }
		}

		public ComponentTypeNodeViewModel( BaseTreeNodeWithCommandsVm parent, ComponentType ct, IProjectHolder ph ) : base( parent, ct, ph )
		{
			Image = "/PwdiProjectPresentation;component/Images/entity.png";
		}

		#region Commands



		/// <summary>
		/// Offers Properties, which runs the rename command under CommandId.Rename, and Delete;
		/// here the wrapped object is also passed as the command's own parameter.
		/// </summary>
		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ComponentTypeNodeViewModel_UpdateContextMenu_Properties___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Rename ),
				},

				new ContextMenuItem()
				{
					Name = LocalizedStrings.ComponentTypeNodeViewModel_UpdateContextMenu_Delete,
					Parameter = Object,
					ItemCommand = new ObservableCommand( DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete ),
				},
			};

			base.UpdateContextMenu();
		}

		/// <summary>
		/// Removes the type from the project, then clears Type on every component whose Type equals
		/// it, so no component keeps pointing at a removed type; returns true in all cases.
		/// </summary>
		protected override bool HandleDeleteThisItem()
		{
			var ct = Object as ComponentType;
			_ph.ProjectDocument.Project.Remove( ct );

			// The Where query is lazy and is enumerated once by the loop below; only the Type
			// property is written during the enumeration.
			var comps = _ph.ProjectDocument.Project.CollectComponents().Where( c => c.Type == ct );
			foreach ( var comp in comps )
			{
				comp.Type = null;
			}
			return true;
		}
		#endregion

		#region Overrides of BaseTreeNodeVm

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// Built once on first read; later reads return the same collection.
				if ( _children == null )
				{
					_children = new ObservableCollection<BaseTreeNodeVm>();
					_children.Add( new AttachmentsNodeVm( this, ComponentType, _ph ) );
				}
				return _children;
			}
		}

		#endregion

		#endregion
	}

	/// <summary>
	/// Node for one component, with a properties editor and children showing its type and
	/// attachments.
	/// </summary>
	public class ComponentNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private Component Component
		{
			get { return Object as Component; }
		}

		public ComponentNodeViewModel( BaseTreeNodeWithCommandsVm parent, Component c, IProjectHolder ph )
			: base( parent, c, ph )
		{
			Image = "/PwdiProjectPresentation;component/Images/object.png";
		}

		#region Overrides of BaseTreeNodeVm

		/// <summary>
		/// A new ComponentEditorWindow is built on every read, bound to a fresh ComponentEditorVm
		/// that receives both the project and this component.
		/// </summary>
		protected override Window EditorDialog
		{
			get
			{
				var res = new ComponentEditorWindow()
				{
					Title = LocalizedStrings.ComponentNodeViewModel_EditorDialog_Component_Properties,
					DataContext = new ComponentEditorVm() { Project = _ph.ProjectDocument.Project, Component = Component },
				};
				return res;
			}
		}

		#region Commands

		/// <summary>
		/// Same Properties and Delete pair as the component type node.
		/// </summary>
		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ComponentTypeNodeViewModel_UpdateContextMenu_Properties___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Rename ),
				},
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ComponentTypeNodeViewModel_UpdateContextMenu_Delete,
					Parameter = Object,
					ItemCommand = new ObservableCommand( DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete ),
				},
			};

			base.UpdateContextMenu();
		}

		/// <summary>
		/// Removes the component from the project list and from its ParentSystem; ParentSystem must
		/// be non-null or the second call throws after the first has already run.
		/// </summary>
		protected override bool HandleDeleteThisItem()
		{
			_ph.ProjectDocument.Project.Remove( Component );
			Component.ParentSystem.Remove( Component );
			return true;
		}

		public void EditCmdExecute( object parameter )
		{

		}

		public bool EditCanExecute( object parameter )
		{
			return true;
		}

		#endregion


		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// The type node appears only when Component.Type is set, and the attachments node
				// always comes last; the list is built once, so changing Type later does not alter
				// it here.
				if ( _children == null )
				{
					_children = new ObservableCollection<BaseTreeNodeVm>();
					if ( Component.Type != null )
					{
						_children.Add( new ComponentTypeNodeViewModel( this, Component.Type, _ph ) );
					}
					_children.Add( new AttachmentsNodeVm( this, Component, _ph ) );
				}
				return _children;
			}
		}
		#endregion

		#endregion
	}

	/// <summary>
	/// Node for one system, listing its components plus an attachments node, and offering add
	/// component, rename and delete.
	/// </summary>
	public class SystemNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private PwdiProject.System System
		{
			get { return Object as PwdiProject.System; }
		}

		public SystemNodeViewModel( BaseTreeNodeWithCommandsVm parent, PwdiProject.System s, IProjectHolder ph )
			: base( parent, s, ph )
		{
			Image = "/PwdiProjectPresentation;component/Images/system.png";

		}

		#region Commands

		/// <summary>
		/// Three menu items in order: add component under CommandId.CreateComponent, rename, and
		/// delete.
		/// </summary>
		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.SystemNodeViewModel_UpdateContextMenu_Add_component,
					Parameter = Object,
					ItemCommand = new ObservableCommand( AddComponentCanExecute, AddComponentCmdExecute, Object, CommandId.CreateComponent ),
				},
				new ContextMenuItem()
				{
					Name = LocalizedStrings.SystemNodeViewModel_UpdateContextMenu_Rename___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Rename ),
				},
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ComponentTypeNodeViewModel_UpdateContextMenu_Delete,
					Parameter = Object,
					ItemCommand = new ObservableCommand( DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete ),
				},
			};

			base.UpdateContextMenu();
		}

		/// <summary>
		/// Removes the system and then each of its components from the project list; the components
		/// remain in System.Components itself.
		/// </summary>
		protected override bool HandleDeleteThisItem()
		{
			_ph.ProjectDocument.Project.Remove( System );
			foreach(var c in System.Components)
			{
				_ph.ProjectDocument.Project.Remove( c );
			}
			return true;
		}

		/// <summary>
		/// Creates a component inside this system using the full component editor rather than the
		/// rename dialog, under the same lock, confirm, add and notify order as the container
		/// create commands.
		/// </summary>
		public void AddComponentCmdExecute( object parameter )
		{
			using ( new ScopesLogger() )
			{
				using ( var locker = new ProjectLocker( _ph.ProjectDocument ) )
				{
					if ( locker.Locked == false )
					{
						Ump.Provider.MsgBox( LocalizedStrings.SystemNodeViewModel_AddComponentCmdExecute_Cannot_lock_project,
							LocalizedStrings.SystemNodeViewModel_AddComponentCmdExecute_Create_Component, MessageBoxButton.OK, MessageBoxImage.Error );
						return;
					}

					var component = new Component();

					// let the user do something with it

					var editor = new ComponentEditorWindow
					{
						Title = LocalizedStrings.SystemNodeViewModel_AddComponentCmdExecute_Create_Component,
						DataContext = new ComponentEditorVm() { Project = _ph.ProjectDocument.Project, Component = component },
					};

					if ( editor.ShowDialog() == true )
					{
						_ph.ProjectDocManager.TrackFeature( FeatureTrackingIds.CreateComponent );
						_ph.ProjectDocument.Project.Add( component );
						// Both adds are needed: the project keeps its own component list, and the
						// system keeps its members.
						System.Add( component );

						// _children is null here if Children was never read, since the getter
						// below builds it lazily.
						if ( _children == null )
							_children = new ObservableCollection<BaseTreeNodeVm>();

						// The new component node is appended after any existing children,
						// including after the attachments node when the list already exists.
						_children.Add( new ComponentNodeViewModel( this, component, _ph ) );

						locker.NeedUpdate = true;

						OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
					}
				}
			}
		}

		public bool AddComponentCanExecute( object parameter )
		{
			return true;
		}

		#endregion

		#region Overrides of BaseTreeNodeVm

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				if ( _children == null )
				{
					// Component nodes come first, in System.Components order, and the attachments
					// node is appended last.
					_children = new ObservableCollection<BaseTreeNodeVm>( System.Components.Select( c => new ComponentNodeViewModel( this, c, _ph ) ) );
					_children.Add( new AttachmentsNodeVm( this, System, _ph ) );
				}
				return _children;
			}
		}

		public override void UpdateChildren( Dictionary<Guid, NamedObject> actualObjects )
		{
			// Resyncs component nodes against System.Components through the generic helper.
			this.UpdateChildren<ComponentNodeViewModel, Component>( actualObjects, System.Components );
		}

		#endregion

		#endregion


	}

	/// <summary>
	/// Node for the project as a whole, with a properties dialog and two fixed containers for
	/// systems and component types.
	/// </summary>
	public class ProjectComponentsNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private Project Project
		{
			get { return Object as Project; }
		}

		public ProjectComponentsNodeViewModel( BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph )
			: base( parent, p, ph )
		{
			Image = "/PwdiProjectPresentation;component/Images/project.png";
		}

		#region Commands

		/// <summary>
		/// A single Properties item that runs the rename command under CommandId.Properties.
		/// </summary>
		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ComponentTypeNodeViewModel_UpdateContextMenu_Properties___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Properties ),
				},
				
			};

			base.UpdateContextMenu();
		}

		protected override Window EditorDialog
		{
			get
			{
				// The title is filled from the project's Name, read through NamedObject, and the
				// window binds to the Project itself.
				var res = new ProjectPropertiesWindow()
				{
					Title = string.Format( LocalizedStrings.ProjectComponentsNodeViewModel_EditorDialog_Project___0___Properties, ( (NamedObject)Project ).Name ),
					DataContext = Project
				};
				return res;
			}
		}

		public void ImportComponentTypeCmdExecute( object parameter )
		{

		}

		public bool ImportComponentTypeCmdCanExecute( object parameter )
		{
			return true;
		}

		public void ImportSystemCmdExecute( object parameter )
		{

		}

		public bool ImportSystemCanExecute( object parameter )
		{
			return true;
		}

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				if ( _children == null )
				{
					// Built once on first read; systems come before component types.
					_children = new ObservableCollection<BaseTreeNodeVm>()
					{
						new ProjectSystemConainerNodeViewModel( this, Project, _ph ),
						new ProjectComponentTypeConainerNodeViewModel( this, Project, _ph ) ,
					};
				}
				return _children;
			}
		}
		#endregion

		#endregion
	}

	/// <summary>
	/// Container node for the project's systems; children are built in the constructor from
	/// Project.Systems.
	/// </summary>
	public class ProjectSystemConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private Project Project
		{
			get { return Object as Project; }
		}

		public ProjectSystemConainerNodeViewModel( BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph )
			: base( parent, p, ph )
		{
			Name = LocalizedStrings.ProjectSystemConainerNodeViewModel_ProjectSystemConainerNodeViewModel_Systems;
			Image = "/PwdiProjectPresentation;component/Images/system.png";
			_children = new ObservableCollection<BaseTreeNodeVm>( Project.Systems.Select( z => new SystemNodeViewModel( this, z, _ph ) ) );
		}

		#region Commands

		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ProjectSystemConainerNodeViewModel_UpdateContextMenu_Create___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( CreateCmdCanExecute, CreateCmdExecute, null, CommandId.Create ),
				},
			};

			base.UpdateContextMenu();
		}


		/// <summary>
		/// Creates a System through the rename dialog under the same lock, confirm, add and notify
		/// order; the feature is tracked as CreateComponent.
		/// </summary>
		public virtual void CreateCmdExecute( object parameter )
		{
			using ( new ScopesLogger() )
			{
				using ( var locker = new ProjectLocker( _ph.ProjectDocument ) )
				{
					if ( locker.Locked == false )
					{
						Ump.Provider.MsgBox( LocalizedStrings.SystemNodeViewModel_AddComponentCmdExecute_Cannot_lock_project,
					LocalizedStrings.ProjectSystemConainerNodeViewModel_CreateCmdExecute_Create_System, MessageBoxButton.OK, MessageBoxImage.Error );
						return;
					}

					var system = new PwdiProject.System();

					// let the user do something with it

					var editor = new RenameWindow { Title = LocalizedStrings.ProjectSystemConainerNodeViewModel_CreateCmdExecute_Create_System, DataContext = system };

					if ( editor.ShowDialog() == true )
					{
						_ph.ProjectDocManager.TrackFeature( FeatureTrackingIds.CreateComponent );
						Project.Add( system );

						if ( _children == null )
							_children = new ObservableCollection<BaseTreeNodeVm>();

						_children.Add( new SystemNodeViewModel( this, system, _ph ) );

						locker.NeedUpdate = true;

						OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
					}
				}
			}
		}

		public virtual bool CreateCmdCanExecute( object parameter )
		{
			return true;
		}
		#endregion

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}
		#endregion

		#region Overrides of BaseTreeNodeVm

		public override void UpdateChildren( Dictionary<Guid, NamedObject> actualObjects )
		{
			// Resyncs system nodes against Project.Systems through the generic helper.
			this.UpdateChildren<SystemNodeViewModel, PwdiProject.System>( actualObjects, Project.Systems );
		}

		#endregion

	}

	/// <summary>
	/// Container node for the project's component types, built eagerly from Project.ComponentTypes.
	/// </summary>
	public class ProjectComponentTypeConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private Project Project
		{
			get { return Object as Project; }
		}

		public ProjectComponentTypeConainerNodeViewModel( BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph )
			: base( parent, p, ph )
		{
			Name = LocalizedStrings.ProjectComponentTypeConainerNodeViewModel_ProjectComponentTypeConainerNodeViewModel_Component_Types;
			Image = "/PwdiProjectPresentation;component/Images/entity.png";
			_children = new ObservableCollection<BaseTreeNodeVm>( Project.ComponentTypes.Select( z => new ComponentTypeNodeViewModel( this, z, _ph ) ) );
		}


		#region Commands

		protected override void UpdateContextMenu()
		{
			_contextMenuItems = new List<ContextMenuItem>()
			{
				new ContextMenuItem()
				{
					Name = LocalizedStrings.ProjectSystemConainerNodeViewModel_UpdateContextMenu_Create___,
					Parameter = Object,
					ItemCommand = new ObservableCommand( CreateCmdCanExecute, CreateCmdExecute, null, CommandId.Create ),
				},
			};

			base.UpdateContextMenu();
		}


		/// <summary>
		/// Creates a ComponentType through the rename dialog; on confirmation it is added to the
		/// project and gets a new ComponentTypeNodeViewModel appended to the children.
		/// </summary>
		public virtual void CreateCmdExecute( object parameter )
		{
			using ( new ScopesLogger() )
			{
				using ( var locker = new ProjectLocker( _ph.ProjectDocument ) )
				{
					if ( locker.Locked == false )
					{
						Ump.Provider.MsgBox( LocalizedStrings.SystemNodeViewModel_AddComponentCmdExecute_Cannot_lock_project,
					LocalizedStrings.ProjectComponentTypeConainerNodeViewModel_CreateCmdExecute_Create_Component_Type, MessageBoxButton.OK, MessageBoxImage.Error );
						return;
					}

					var componentType = new ComponentType();

					// let the user do something with it

					var editor = new RenameWindow { Title = LocalizedStrings.ProjectComponentTypeConainerNodeViewModel_CreateCmdExecute_Create_Component_Type, DataContext = componentType };

					if ( editor.ShowDialog() == true )
					{
						_ph.ProjectDocManager.TrackFeature( FeatureTrackingIds.CreateComponent );
						Project.Add( componentType );

						if ( _children == null )
							_children = new ObservableCollection<BaseTreeNodeVm>();

						_children.Add( new ComponentTypeNodeViewModel( this, componentType, _ph ) );

						locker.NeedUpdate = true;

						OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
					}
				}
			}
		}

		public virtual bool CreateCmdCanExecute( object parameter )
		{
			return true;
		}
		#endregion

		#region Children

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}
		#endregion

		#region Overrides of BaseTreeNodeVm

		public override void UpdateChildren( Dictionary<Guid, NamedObject> actualObjects )
		{
			// Resyncs component type nodes against Project.ComponentTypes through the generic
			// helper.
			this.UpdateChildren<ComponentTypeNodeViewModel, ComponentType>( actualObjects, Project.ComponentTypes );
		}

		#endregion
	}
}
