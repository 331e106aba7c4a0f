/*
 * Builds the project plugin's extra context-menu entries for folders, project items and
 * attachments, answers command lifecycle queries, and returns editor windows for project info and
 * mappings. Command handlers live in a two-level table keyed by command id and then by the object
 * type each handler serves. The constructor fills that table through AddCommand, and CanExecute,
 * WillStart and Ended look a handler up by the parameter's runtime type before forwarding to it.
 * The menu builders choose entries from the folder role, the document's file extension and whether
 * the Revit Server connection is valid.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using ProjectPlugin.IntegratedCmdHandlers;
using ProjectPlugin.ProjectCmdHandlers;
using System.Windows;
using System.Windows.Controls;
using ProjectPlugin.ProjectEditors;
using PwdiProjectPresentation.ProjectEditors;
using ProjectPlugin.RevitServer;
using ProjectPlugin.Utils;

namespace ProjectPlugin.CommandHandlers
{
	public class PwdiProjectCmdHandler : ICommandObserver
	{
		/// <summary>
		/// Command id, then object type, then handler. The constructor fills it; when a parameter
		/// type has no entry, the lifecycle methods fall back to their defaults.
		/// </summary>
		private Dictionary<CommandId, Dictionary<Type, ICmdHandler>> _handlers;

		/// <summary>
		/// Read from the printer registry on every access; nothing is cached here.
		/// </summary>
		public List<string> SupportedPrinters 
        {
            get
            {
                return IntegratedCmdHandlers.PrinterRegistry.GetSupportedPrinters();
            }
        }

        public PwdiProjectCmdHandler()
		{
			// The table must exist before the AddCommand calls below. AddCommand uses
			// Dictionary.Add, which throws ArgumentException on a repeated key, so each registered
			// handler needs a distinct (Id, Type) pair.
			_handlers = new Dictionary<CommandId, Dictionary<Type, ICmdHandler>>();
			AddCommand(new OpenCommandPwdiHandler(false, false, false));
			AddCommand(new OpenCommandPwdiHandler(true, false, false));
		    AddCommand(new OpenCommandPwdiHandler(false, true, false));
		    AddCommand(new OpenAttachmentCommandPwdiHandler(false, false, false));
			AddCommand(new OpenAttachmentCommandPwdiHandler(true, false, false));
			AddCommand(new AssociateCommandPwdiHandler());
		    AddCommand(new ReloadAttachmentCommandPwdiHandler());
		    AddCommand(new ReloadAllAttachmentCommandPwdiHandler());
		}

		/// <summary>
		/// Appends entries by folder role. A folder whose role is none of Publications, Families or
		/// ModelSource gets nothing, and each matching group starts with a separator.
		/// </summary>
		private void AddFolderMenuItems(List<ContextMenuItem> items, ProjectFolder projectFolder)
		{
			if (projectFolder.FolderRole == FolderRole.Publications)
			{
				items.Add(ContextMenuItem.Separator);
                items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_to_PDF___, Parameter = projectFolder, ItemCommand = new PublishPdfDlgCommand(projectFolder, false)});
				items.Add(new ContextMenuItem {Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_sheets_to_DWG, Parameter = projectFolder, ItemCommand = new PublishDwgCommand(projectFolder) });
                items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_Report, Parameter = projectFolder, ItemCommand = new ReportCmdHandler(projectFolder) });
                // The i-Model publish entry is offered only while ImprAssembly is non-null.
                if(Application.Instance.ImprAssembly != null)
                    items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_i_Model, Parameter = projectFolder, ItemCommand = new PublishImpr(projectFolder) });

            }
			if (projectFolder.FolderRole == FolderRole.Families)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_Family, Parameter = projectFolder, ItemCommand = new PublishFamilyCommand(projectFolder) });
			}
			// The three ModelSource blocks share this one separator. The folder gets two entries,
			// or three when the Revit Server connection is valid, in this order: current document,
			// Revit Server item, local item.
			if (projectFolder.FolderRole == FolderRole.ModelSource)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_current_document, Parameter = projectFolder, ItemCommand = new AddCurrentItemCommand(projectFolder) });
			}
			if (projectFolder.FolderRole == FolderRole.ModelSource && Application.Instance.RevitServer.IsValid)
			{
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_Revit_Server_item___, Parameter = projectFolder, ItemCommand = new AddRevitServerItemCommand(projectFolder) });
			}
			if (projectFolder.FolderRole == FolderRole.ModelSource)
			{
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_local_Revit_item___, Parameter = projectFolder, ItemCommand = new AddLocalItemCommand(projectFolder) });
			}
		}

		/// <summary>
		/// The caller invokes this only when Document is non-null, because both extension lookups
		/// dereference it.
		/// </summary>
		private void AddProjectItemMenuItems(List<ContextMenuItem> items, ProjectItem projectItem)
		{
		    // Path.GetExtension keeps the dot, so "Tower.RVT" gives ".RVT". The result goes
		    // through RevitUtils.TryToLower before the comparisons with lowercase literals, and
		    // the repository path is used only when the original name has no extension.
		    string ext = RevitUtils.TryToLower(Path.GetExtension(projectItem.Document.OriginalName));
		    if (string.IsNullOrEmpty(ext))
                ext = RevitUtils.TryToLower(Path.GetExtension(projectItem.Document.RepositoryPath));

			// Detach and eTransmit apply only to .rvt files in a ModelSource folder. A Revit
			// Server item also needs a valid server connection; a local item does not.
			if (projectItem.ParentFolder.FolderRole == FolderRole.ModelSource
				&& ext == ".rvt"
				&& (!projectItem.IsRevitServerItem() || Application.Instance.RevitServer.IsValid))
			{
				// A separator is added only after existing items that do not already end in one,
				// so the menu neither starts with a separator nor doubles one here.
				if (items.Any() && !items.Last().IsSeparator) items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Detach_from_central___, Parameter = projectItem, ItemCommand = new DetachFromCentralCommand(projectItem) });
			    items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_eTransmit___, Parameter = projectItem, ItemCommand = new ETransmitItemCommand(projectItem) });
			}
			if (ext == ".rfa" && projectItem.ParentFolder.FolderRole != FolderRole.ModelSource)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Load_family, Parameter = projectItem, ItemCommand = new LoadFamilyCommand(projectItem) });
			}
		    if(!string.IsNullOrEmpty(ext) && ImportCadCommand.SupportedExt.Contains(ext))
            {
                items.Add(ContextMenuItem.Separator);
                items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Import_document, Parameter = projectItem, ItemCommand = new ImportCadCommand(projectItem) });
            }
			// Link entries need the parent folder mapped to a non-empty local folder. Membership
			// is tested by substring search in a dot-joined list, so ".ifczip" is found in
			// ".ifc.ifczip.ifcxml". Each list is checked independently.
			if (!string.IsNullOrEmpty(ext) && projectItem.ParentFolder.UsesMappedLocalFolder && !String.IsNullOrEmpty(projectItem.ParentFolder.MappedLocalFolder))
			{
				if (ext != null && ".rvt".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_Revit, Parameter = projectItem, ItemCommand = new AttachRvtCommand(projectItem) });
				}
				if (ext != null && ".ifc.ifczip.ifcxml".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_IFC, Parameter = projectItem, ItemCommand = new AttachIfcCommand(projectItem) });
				}
				if (ext != null && ".dwg.dxf.dgn.sat.skp".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_CAD, Parameter = projectItem, ItemCommand = new AttachCadCommand(projectItem) });
				}
				if (ext != null && ".dwfx.dwf".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_DWF_Markup, Parameter = projectItem, ItemCommand = new AttachMarkupCommand(projectItem) });
				}
				if (ext != null && ".rcp.rcs".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_Point_Cloud, Parameter = projectItem, ItemCommand = new AttachPointCloudCommand(projectItem) });
				}
			}
		    // Document Properties appears only for Revit Server items while the server connection
		    // is valid.
		    if (projectItem.IsRevitServerItem() && Application.Instance.RevitServer.IsValid)
		    {
                items.Add(ContextMenuItem.Separator);
                items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Document_Properties, Parameter = projectItem, ItemCommand = new RevitServerItemPropertiesCommand(projectItem) });
            }
        }

        /// <summary>
        /// The extension is read from the repository path first and the original name second, the
        /// reverse of AddProjectItemMenuItems. The menu item's Parameter is the attachment, but
        /// each command is built on the attachment's project item.
        /// </summary>
        private void AddAttachmentMenuItems(List<ContextMenuItem> items, Attachment attachment)
        {
            var projectItem = attachment.ProjectItem;
            if (projectItem.Document != null)
            {
                string ext = RevitUtils.TryToLower(Path.GetExtension(projectItem.Document.RepositoryPath));
                if (String.IsNullOrEmpty(ext))
                    ext = RevitUtils.TryToLower(Path.GetExtension(projectItem.Document.OriginalName));

                if (ext == ".rfa" && projectItem.ParentFolder.FolderRole != FolderRole.ModelSource)
                {
                    items.Add(ContextMenuItem.Separator);
                    items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Load_family, Parameter = attachment, ItemCommand = new LoadFamilyCommand(projectItem) });
                }
                if (ext != null && ImportCadCommand.SupportedExt.Contains(ext))
                {
                    items.Add(ContextMenuItem.Separator);
                    items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Import_document, Parameter = attachment, ItemCommand = new ImportCadCommand(projectItem) });
                }
            }
        }

        #region New menu handling
        /// <summary>
        /// A null object or list leaves the menu unchanged. The type tests below are independent
        /// and all append to the same list.
        /// </summary>
        public void AddCustomItemsToMenu(NamedObject obj, List<ContextMenuItem> items)
		{
			if (obj == null || items == null) return;

			// Folder menu items
			var fld = obj as ProjectFolder;
			if (fld != null)
			{
				AddFolderMenuItems(items, fld);
			}

			// Project item menu items
			var prIt = obj as ProjectItem;
			if (prIt != null)
			{
				// AddProjectItemMenuItems reads Document's names, so it is skipped when Document
				// is null.
				if (prIt.Document != null) AddProjectItemMenuItems(items, prIt);
			}
            var attachment = obj as Attachment;
            if (attachment != null)
            {
                // AddAttachmentMenuItems dereferences ProjectItem at once, so it is skipped when
                // ProjectItem is null.
                if (attachment.ProjectItem != null) AddAttachmentMenuItems(items, attachment);
            }
        }
		#endregion

		#region commands handlers
		/// <summary>
		/// Initializes command handlers hierarchy
		/// </summary>
		/// <param name="cmds"></param>
		private void AddCommand(ICmdHandler cmds)
		{
			// The inner table for an id is created on that id's first registration. A second
			// handler with the same id and type makes Add throw.
			Dictionary<Type, ICmdHandler> menuItems;
			if (!_handlers.TryGetValue(cmds.Id, out menuItems))
			{
				menuItems = new Dictionary<Type, ICmdHandler>();
				_handlers.Add(cmds.Id, menuItems);
			}
			menuItems.Add(cmds.Type, cmds);
		}

		/// <summary>
		/// Get the handler for a pair [command id]-[object type]
		/// </summary>
		/// <param name="cId"></param>
		/// <param name="itemType"></param>
		/// <returns></returns>
		private ICmdHandler GetCommandHandler(CommandId cId, Type itemType)
		{
			// The exact runtime type is tried first, then only its direct base type. A handler
			// registered for ProjectItem serves a direct subclass of ProjectItem, but not a class
			// two levels below. Returns null when the id is unknown or neither type matches.
			Dictionary<Type, ICmdHandler> menuItems;
			if (!_handlers.TryGetValue(cId, out menuItems)) return null;
			ICmdHandler handler;
			menuItems.TryGetValue(itemType, out handler);
			if (handler == null && null != itemType.BaseType) menuItems.TryGetValue(itemType.BaseType, out handler);
			return handler;
		}

		public bool? CanExecute(ObservableCommand command, object parameter)
		{
			// A null command or parameter, or no handler, yields true. A found handler's Type is
			// the parameter's type or its direct base, and handler types are NamedObject
			// subclasses, so the cast holds.
			if (command == null || parameter == null) return true;
			ICmdHandler handler = GetCommandHandler(command.CommandId, parameter.GetType());
			if (handler == null) return true; 
			return handler.CanExecute((NamedObject)parameter);
		}

		public bool WillStart(ObservableCommand command, object parameter)
		{
			if (command == null || parameter == null) return true;
			ICmdHandler handler = GetCommandHandler(command.CommandId, parameter.GetType());
			if (handler == null) return true;
			return handler.WillStart((NamedObject)parameter);
		}

		/// <summary>
		/// With no command, parameter or handler, nothing is notified.
		/// </summary>
		public void Ended(ObservableCommand command, object parameter)
		{
			if (command == null || parameter == null) return;
			ICmdHandler handler = GetCommandHandler(command.CommandId, parameter.GetType());
			if (handler == null) return;
			handler.Ended((NamedObject) parameter);
		}
		#endregion

		/// <summary>
		/// Returns a five-page wizard for ProjectInfoVm, a window for an Environment or Project
		/// mapping, and null for any other object or mapping type.
		/// </summary>
		public Window GetCustomEditor(object editable)
		{
			var projInfo = editable as ProjectInfoVm;
			if (projInfo != null)
			{
				// The template page starts with IsNone set. Each mapping page gets a fresh Mapping
				// of its type.
				var wizVm = new ProjectTemplateInfoVm() { ProjInfo = projInfo, IsNone = true };
				var prjMappingsVm = new TemplateProjMappingVm(null, projInfo, new Mapping() { Type = MappingType.Project });
				var envMappingsVm = new TemplateProjMappingVm(null, projInfo, new Mapping() { Type = MappingType.Environment });
				// Pages run template, properties, locations, project mappings, then environment
				// mappings; only the last three set AllowFinish. Each page pairs a view with a
				// view model and an actor built on that same view model.
				return new GenericWizard
				{
					MsgProvider = Ump.Provider,
					VM = new PWDIWizardVm
					{
						WizTitle = PwdiProjectPresentation.LocalizedStrings.ProjWiz_WindowTitle,
                        WizPages = new List<WizPageVm>
                        {
                            new WizPageVm
                            {
                                PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_TemplatePageTitle, 
                                ContentControl = new ProjectWizard1Template(), 
                                PageContentVm = wizVm, PageActor = new ProjectWizard1TemplateActor(wizVm)
                            },
                            new WizPageVm
                            {
                                PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_PropertiesPageTitle, 
                                ContentControl = new ProjectWizard2Props(), 
                                PageContentVm = projInfo, 
                                PageActor = new ProjectWizard2PropsActor(projInfo)
                            },
                            new WizPageVm
                            {
                                PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_LocationsPageTitle, 
                                ContentControl = new ProjectWizard3Locations(), 
                                AllowFinish = true,
                                PageContentVm = projInfo, 
                                PageActor = new ProjectWizard3LocationsActor(projInfo)
                            },
                            new WizPageVm
                            {
                                PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_ProjMappingPageTitle, 
                                ContentControl = new ProjectWizard4PrjMappings(), 
                                AllowFinish = true,
                                PageContentVm = prjMappingsVm,
                                PageActor = new ProjectWizard4PrjMappingsActor(prjMappingsVm)
                            },
                            new WizPageVm
                            {
                                PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_EnvMappingPageTitle, 
                                ContentControl = new ProjectWizard5EnvMappings(), 
                                AllowFinish = true,
                                PageContentVm = envMappingsVm, 
                                PageActor = new ProjectWizard5EnvMappingsActor(envMappingsVm)
                            }
                        }
                    }
                };

            }
		    var mapping = editable as Mapping;
		    if (mapping == null) return null;
            if (mapping.Type == MappingType.Environment)
		    {
                // The view model gets the active Revit document, or null when no UI document is
                // open, along with the project document and the mapping. The view model and the
                // window then reference each other through ParentWindow and DataContext.
                var wizVm = new MappingViewModel(Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null, Application.Instance.ProjectDocument, mapping);
                MappingWindow wiz = new MappingWindow();
                wizVm.ParentWindow = wiz;
                wiz.DataContext = wizVm;
                return wiz;
		    }
            if (mapping.Type == MappingType.Project)
            {
                var wizVm = new ProjectMappingViewModel(Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null, Application.Instance.ProjectDocument, mapping);
                ProjectMappingWindow wiz = new ProjectMappingWindow();
                wizVm.ParentWindow = wiz;
                wiz.DataContext = wizVm;
                return wiz;
            }
            return null;
        }
    }

	/// <summary>
	/// Base for the handlers in the table. Type reports T, which is the key AddCommand files the
	/// handler under, and the untyped members cast to T before calling the virtual overloads.
	/// Unless overridden, CanExecute returns null, WillStart returns true and Ended does nothing.
	/// </summary>
	public class PwdiProjectCmdHandlerBase<T> : ICmdHandler  where T: NamedObject
	{
		public PwdiProjectCmdHandlerBase(CommandId id) { Id = id; }

		public CommandId Id { get; protected set; }

		public virtual bool? CanExecute(T obj) { return null; }
		public virtual bool WillStart(T obj) { return true; }
		public virtual void Ended(T obj) {}

		public Type Type => typeof(T);

		#region ICmdHandler implementation
		public bool? CanExecute(NamedObject obj)
		{
			// GetCommandHandler routes only T or a direct subclass of T here, so this cast
			// succeeds for those objects; any other NamedObject would throw InvalidCastException.
			return CanExecute((T)obj);
		}

		public bool WillStart(NamedObject obj)
		{
			return WillStart((T)obj);
		}

		public void Ended(NamedObject obj)
		{
			Ended((T)obj);
		}
		#endregion
	}
}
