/*
 * Dispatches project-tree command events and builds context menus for project folders, items and
 * attachments. The constructor fills a two-level table of handlers keyed by command id and then by
 * item type. CanExecute, WillStart and Ended look up a handler in that table from the command and
 * the runtime type of its parameter, and forward to it. AddCustomItemsToMenu appends entries
 * chosen by folder role, file extension, local folder mapping and Revit Server state.
 * GetCustomEditor returns a window for each of the two handled Mapping types.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.NodeViewModels;
using ProjectPlugin.IntegratedCmdHandlers;
using ProjectPlugin.ProjectCmdHandlers;
using ProjectPlugin.ProjectEditors;

namespace ProjectPlugin.CommandHandlers
{
	public class PwdiProjectCmdHandler : ICommandObserver
	{
		/// <summary>
		/// Outer key is the command id and inner key is the item type a handler accepts, so one
		/// command can have a different handler for each kind of node.
		/// </summary>
		private Dictionary<CommandId, Dictionary<Type, ICmdHandler>> _handlers;

		public List<string> SupportedPrinters
		{
			get
			{
				// Delegates to PrinterRegistry on every read, so the list is not cached here.
				return PrinterRegistry.GetSupportedPrinters();
			}
		}


		public PwdiProjectCmdHandler()
		{
			// The table must exist before the AddCommand calls below, which write into it.
			_handlers = new Dictionary<CommandId, Dictionary<Type, ICmdHandler>>();

			// AddCommand uses Dictionary.Add for the inner map, so two handlers with the same Id
			// and Type would throw here and the constructor would fail.
			AddCommand(new OpenCommandPwdiHandler(false,false,false));
			AddCommand(new OpenCommandPwdiHandler(true,false,false));
			AddCommand(new OpenCommandPwdiHandler(false,true,false));
			AddCommand(new OpenAttachmentCommandPwdiHandler(false, false, false));
			AddCommand(new OpenAttachmentCommandPwdiHandler(true, false, false));
			AddCommand(new AssociateCommandPwdiHandler());
			AddCommand(new ReloadAttachmentCommandPwdiHandler());
			AddCommand(new ReloadAllAttachmentCommandPwdiHandler());
		}

		private void AddFolderMenuItems(List<ContextMenuItem> items, ProjectFolder projectFolder)
		{
			// The role checks are separate ifs that run in order, so each role adds its own
			// separator followed by its entries.
			if (projectFolder.FolderRole == FolderRole.PublishTarget)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_to_PDF___, Parameter = projectFolder, ItemCommand = new PublishPdfDlgCommand(projectFolder, false) });
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_sheets_to_DWG, Parameter = projectFolder, ItemCommand = new PublishDwgCommand(projectFolder) });
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_Report, Parameter = projectFolder, ItemCommand = new ReportCmdHandler(projectFolder) });
				// The entry for this command is offered only when
				// Application.Instance.ImprAssembly is non-null.
				if (Application.Instance.ImprAssembly != null)
				{
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_i_Model, Parameter = projectFolder, ItemCommand = new PublishImpr(projectFolder) });
				}
			}
			if (projectFolder.FolderRole == FolderRole.PublishTargetFamily)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_Family, Parameter = projectFolder, ItemCommand = new PublishFamilyCommand(projectFolder) });
			}
			if (projectFolder.FolderRole == FolderRole.DocumentRepository)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_current_document, Parameter = projectFolder, ItemCommand = new AddCurrentItemCommand(projectFolder) });
			}
			// Only the first DocumentRepository block adds a separator, so the Revit Server and
			// local item entries follow the add-current-document entry with no separator between
			// them.
			if (projectFolder.FolderRole == FolderRole.DocumentRepository && Application.Instance.RevitServer.IsValid)
			{
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_Revit_Server_item___, Parameter = projectFolder, ItemCommand = new RevitServer.AddRevitServerItemCommand(projectFolder) });
			}
			if (projectFolder.FolderRole == FolderRole.DocumentRepository)
			{
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_local_Revit_item___, Parameter = projectFolder, ItemCommand = new AddLocalItemCommand(projectFolder) });
			}
		}
		private void AddProjectItemMenuItems(List<ContextMenuItem> items, ProjectItem projectItem)
		{
			// The extension comes from OriginalName and falls back to RepositoryPath when
			// OriginalName has none. Both are lowercased, so "A.RVT" yields ".rvt".
			var ext = Path.GetExtension(projectItem.Document.OriginalName ?? String.Empty).ToLower();
			if (String.IsNullOrEmpty(ext))
				ext = Path.GetExtension(projectItem.Document.RepositoryPath.ToLower());
			// A Revit Server item gets these entries only when the server connection is valid. Any
			// other .rvt item in a document repository always gets them.
			if (projectItem.ParentFolder.FolderRole == FolderRole.DocumentRepository 
				&& ext == ".rvt" && 
				(!projectItem.IsRevitServerItem() || Application.Instance.RevitServer.IsValid))
			{
				// Avoids a double separator when the list already ends with one, and avoids a
				// leading separator when the list is empty.
				if (items.Any() && !items.Last().IsSeparator)
					items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Detach_from_central___ , Parameter = projectItem, ItemCommand = new DetachFromCentralCommand(projectItem) });
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_eTransmit___, Parameter = projectItem, ItemCommand = new ETransmitItemCommand(projectItem) });
			}
			if (ext == ".rfa" && projectItem.ParentFolder.FolderRole != FolderRole.DocumentRepository)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Load_family, Parameter = projectItem, ItemCommand = new LoadFamilyCommand(projectItem) });
			}
			// Membership is tested as a substring of the joined extension list. For example,
			// ".png" is found inside ".dwg.jpg.png...".
			if (!String.IsNullOrEmpty(ext) && ".dwg.jpg.png.gif.jpeg.tif.bmp".Contains(ext))
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Import_document, Parameter = projectItem, ItemCommand = new ImportCadCommand(projectItem) });
			}

			// link actions
			if (!String.IsNullOrEmpty(ext) && projectItem.ParentFolder.UsesMappedLocalFolder && !String.IsNullOrEmpty(projectItem.ParentFolder.MappedLocalFolder))
			{
				if (".rvt".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_Revit, Parameter = projectItem, ItemCommand = new AttachRvtCommand(projectItem) });
				}
				if (".ifc.ifczip.ifcxml".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_IFC, Parameter = projectItem, ItemCommand = new AttachIfcCommand(projectItem) });
				}
				
				if (".dwg.dxf.dgn.sat.skp.".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_CAD, Parameter = projectItem, ItemCommand = new AttachCadCommand(projectItem) });
				}

				if (".dwfx.dwf".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_DWF_Markup, Parameter = projectItem, ItemCommand = new AttachMarkupCommand(projectItem) });
				}

				if (".rcp.rcs".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_Point_Cloud, Parameter = projectItem, ItemCommand = new AttachPointCloudCommand(projectItem) });
				}
			}
			// This entry is added even when the item is not in a document repository, as long as
			// it is a server item and the server is valid.
			if (projectItem.IsRevitServerItem() && Application.Instance.RevitServer.IsValid )
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Document_Properties, Parameter = projectItem, ItemCommand = new RevitServer.RevitServerItemPropertiesCommand(projectItem) });
			}
		}
		private void AddAttachmentMenuItems(List<ContextMenuItem> items, Attachment attachment)
		{
			var projectItem = attachment.ProjectItem;
			if (projectItem.Document != null)
			{
				// Here RepositoryPath is tried first and OriginalName second, which is the reverse
				// of the project-item order. The OriginalName fallback is not lowercased.
				var ext = Path.GetExtension(projectItem.Document.RepositoryPath.ToLower());
				if (String.IsNullOrEmpty(ext))
					ext = Path.GetExtension(projectItem.Document.OriginalName);
				if (ext == ".rfa" && projectItem.ParentFolder.FolderRole != FolderRole.DocumentRepository)
				{
					items.Add(ContextMenuItem.Separator);
					// The menu Parameter is the attachment, but the command is built from its
					// owning project item.
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Load_family, Parameter = attachment, ItemCommand = new LoadFamilyCommand(projectItem) });
				}
				if (ext != null && ".dwg.jpg.png.gif.jpeg.tif.bmp".Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Import_document, Parameter = attachment, ItemCommand = new ImportCadCommand(projectItem) });
				}
			}
		}

		public void AddCustomItemsToMenu(NamedObject obj, List<ContextMenuItem> items)
		{
			// Returning here leaves the list unchanged when there is no object or no list.
			if (obj == null || items == null)
				return;

			// These three type tests are independent, so an object that passes more than one test
			// gets each matching set of entries.
			var folder = obj as ProjectFolder;
			if (folder != null)
				AddFolderMenuItems(items, folder);

			var projectItem = obj as ProjectItem;
			if (projectItem != null && projectItem.Document != null)
				AddProjectItemMenuItems(items, projectItem);

			var attachment = obj as Attachment;
			if (attachment != null && attachment.ProjectItem != null)
				AddAttachmentMenuItems(items, attachment);
		}

		/// <summary>
		/// The handler is filed under its Id and its Type. A new inner map is created the first
		/// time an Id is seen.
		/// </summary>
		private void AddCommand(ICmdHandler cmdh)
		{
			Dictionary<Type, ICmdHandler> tHandlers;
			if (!_handlers.TryGetValue(cmdh.Id, out tHandlers))
			{
				tHandlers = new Dictionary<Type, ICmdHandler>();
				_handlers.Add(cmdh.Id, tHandlers);
			}
			tHandlers.Add(cmdh.Type, cmdh);
		}
		/// <summary>
		/// Returns null when no handler matches. Only the exact type and its direct base type are
		/// tried. For example, a handler registered for NamedObject is not found for a type two
		/// levels below it.
		/// </summary>
		private ICmdHandler GetCommandHandler(CommandId cId, Type itemType)
		{
			Dictionary<Type, ICmdHandler> tHandlers;
			if (!_handlers.TryGetValue(cId, out tHandlers))
				return null;
			ICmdHandler cmdh;
			tHandlers.TryGetValue(itemType, out cmdh);
			if (cmdh == null && null != itemType.BaseType)
				tHandlers.TryGetValue(itemType.BaseType, out cmdh);
			return cmdh;
		}

		/// <summary>
		/// A missing command, a null parameter or no registered handler yields true. Otherwise the
		/// handler's answer is returned, and that answer may be null.
		/// </summary>
		public bool? CanExecute(ObservableCommand command, object parameter)
		{
			if (command == null)
				return true;
			if (null == parameter)
				return true;

			var cmdh = GetCommandHandler(command.CommandId, parameter.GetType());
			if (null == cmdh)
				return true;
			// The cast succeeds because the handler was found by the parameter's own type or its
			// base type, and handlers are keyed by a NamedObject subtype.
			return cmdh.CanExecute((NamedObject)parameter);
		}

		/// <summary>
		/// Follows the same lookup as CanExecute and returns true when there is nothing to ask.
		/// </summary>
		public bool WillStart(ObservableCommand command, object parameter)
		{
			if (command == null)
				return true;
			if (null == parameter)
				return true;

			var cmdh = GetCommandHandler(command.CommandId, parameter.GetType());
			if (null == cmdh)
				return true;
			return cmdh.WillStart((NamedObject)parameter);
		}

		/// <summary>
		/// Silently does nothing when no handler applies, so Ended has no effect for commands with
		/// no registered handler.
		/// </summary>
		public void Ended(ObservableCommand command, object parameter)
		{
			if (command == null)
				return;
			if (null == parameter)
				return;

			var cmdh = GetCommandHandler(command.CommandId, parameter.GetType());
			if (null == cmdh)
				return;
			cmdh.Ended((NamedObject)parameter);
		}
		/// <summary>
		/// Custom editors for inline editing
		/// </summary>
		public Window GetCustomEditor(object editable)
		{
			// Objects that are not a Mapping, and mapping types other than Model and ProjectInfo,
			// get no custom editor (null).
			var mapping = editable as Mapping;
			if (mapping == null)
				return null;

			if (mapping.Type == MappingType.Model)
			{
				// The active document is passed as null when no document is open, so the view
				// model must accept that.
				var mappingVm = new MappingViewModel(Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null, Application.Instance.ProjectDocument.Project, mapping);
				var re = new MappingWindow();
				// The view model keeps a reference to its window before becoming the window's
				// DataContext.
				mappingVm.ParentWindow = re;
				re.DataContext = mappingVm;
				return re;
			}
			if (mapping.Type == MappingType.ProjectInfo)
			{
				var mappingVm = new ProjectMappingViewModel(Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null, Application.Instance.ProjectDocument.Project, mapping);
				var re = new ProjectMappingWindow();
				mappingVm.ParentWindow = re;
				re.DataContext = mappingVm;
				return re;
			}
			return null;
		}



	}
}
