/*
 * Supplies context-menu entries and command handling for project tree objects.
 * AddCustomItemsToMenu checks whether the object is a ProjectFolder, ProjectItem or Attachment and
 * appends entries to the caller's list; which entries appear depends on the folder role and the
 * file extension. The constructor stores handlers by command id and parameter type. CanExecute,
 * WillStart and Ended look up a handler from the command's id and the parameter's runtime type and
 * forward the call to it; when no handler matches they return true or do nothing. GetCustomEditor
 * builds a five-page wizard for a ProjectInfoVm, or one of two mapping windows for a Mapping.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Controls;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectEditors;
using ProjectPlugin.IntegratedCmdHandlers;
using ProjectPlugin.ProjectCmdHandlers;
using ProjectPlugin.ProjectEditors;
using ProjectPlugin.RevitServer;

namespace ProjectPlugin.CommandHandlers
{
	/// <summary>
	/// Implements ICommandObserver interface and provides a way to execute handlers 
	/// bounded to commands
	/// </summary>
	public class PwdiProjectCmdHandler : ICommandObserver
	{
		/// <summary>
		/// Two-level lookup: the outer key is the command id and the inner key is the parameter
		/// type a handler accepts (its Type), so one command can have a different handler for each
		/// object type.
		/// </summary>
		Dictionary<CommandId, Dictionary<System.Type, ICmdHandler>> _handlers;

		public List<string> SupportedPrinters
		{
			// Reads through to PrinterRegistry on every access; nothing is cached here.
			get { return PrinterRegistry.GetSupportedPrinters(); }
		}

		// constructor
		public PwdiProjectCmdHandler()
		{
			// handlers for Open commands
			_handlers = new Dictionary<CommandId, Dictionary<System.Type, ICmdHandler>>();
			// Every handler goes through AddCommand, which uses Dictionary.Add for the inner map.
			// Two handlers with the same Id and Type would throw ArgumentException here, so each
			// of these registrations must differ in one of the two.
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
		/// Branches on the folder's role: drawing-sheet folders get publish entries, family folders
		/// get a family-publish entry and project folders get add-document entries. Other roles add
		/// nothing. Each command is built with the folder it acts on, and the folder is also passed
		/// as Parameter.
		/// </summary>
		private void AddFolderMenuItems(List<ContextMenuItem> items, ProjectFolder projectFolder)
		{
			if (projectFolder.FolderRole == FolderRole.DrawingSheets)
			{
				items.Add(ContextMenuItem.Separator);
				
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_to_PDF___, 
					Parameter = projectFolder, ItemCommand = new PublishPdfDlgCommand(projectFolder, false)});

				items.Add(new ContextMenuItem
				{
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_sheets_to_DWG, 
					Parameter = projectFolder, 
					ItemCommand = new PublishDwgCommand(projectFolder)
				});

				
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_Report, Parameter = projectFolder, ItemCommand = new ReportCmdHandler(projectFolder) });
				// The i-Model publish entry appears only when ImprAssembly is non-null.
				if (Application.Instance.ImprAssembly != null)
				    items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_i_Model, Parameter = projectFolder, ItemCommand = new PublishImpr(projectFolder) });

			}

			if (projectFolder.FolderRole == FolderRole.Family)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem
				{
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Publish_Family,
					Parameter = projectFolder,
					ItemCommand = new PublishFamilyCommand(projectFolder)
				});
			}

			// add document commands
			if (projectFolder.FolderRole == FolderRole.Project)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem 
				{ 
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_current_document, 
					Parameter = projectFolder, 
					ItemCommand = new AddCurrentItemCommand(projectFolder) 
				});
			}

			// Add Revit Server Item
			if (projectFolder.FolderRole == FolderRole.Project && Application.Instance.RevitServer.IsValid)
			{
				// Offered only while the Revit Server connection reports IsValid; the
				// current-document and local-item entries do not depend on the server.
				items.Add(new ContextMenuItem { 
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_Revit_Server_item___, 
					Parameter = projectFolder, 
					ItemCommand = new AddRevitServerItemCommand(projectFolder) 
				});
			}

			// add local item
			if (projectFolder.FolderRole == FolderRole.Project)
			{
				items.Add(new ContextMenuItem 
				{ 
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddFolderMenuItems_Add_local_Revit_item___, 
					Parameter = projectFolder, 
					ItemCommand = new AddLocalItemCommand(projectFolder) 
				});
			}
		}

		/// <summary>
		/// Picks entries by the item's file extension, taken through RevitUtils.TryToLower from
		/// Document.OriginalName. When that gives null or empty, the extension comes from
		/// Document.RepositoryPath instead: an OriginalName with no extension and a RepositoryPath
		/// ending in a file name with ".rvt" takes ".rvt" from the path. The caller ensures
		/// Document is non-null.
		/// </summary>
		private void AddProjectItemMenuItems(List<ContextMenuItem> items, ProjectItem projectItem)
		{
			// get file extension and to lower
			string ext = Utils.RevitUtils.TryToLower(System.IO.Path.GetExtension(projectItem.Document.OriginalName));
			if (string.IsNullOrEmpty(ext))
				ext = Utils.RevitUtils.TryToLower(System.IO.Path.GetExtension(projectItem.Document.RepositoryPath));

			// Detach and eTransmit need a .rvt item in a project-role folder. A Revit Server item
			// qualifies only while the server IsValid; a non-server item qualifies regardless.
			if (projectItem.ParentFolder.FolderRole == FolderRole.Project && 
				ext == ".rvt" && 
				(!projectItem.IsRevitServerItem() || Application.Instance.RevitServer.IsValid))
			{
				// A separator is added only when the list already has entries and does not end in
				// one, so this block never starts the menu with a separator or doubles one. The
				// later blocks add theirs unconditionally.
				if (items.Any() && !items.Last().IsSeparator) 
					items.Add(ContextMenuItem.Separator);

				// detach from central
				items.Add(new ContextMenuItem 
				{ 
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Detach_from_central___, 
					Parameter = projectItem, 
					ItemCommand = new DetachFromCentralCommand(projectItem) 
				});

				// eTransmit dialog
				items.Add(new ContextMenuItem
				{
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_eTransmit___,
					Parameter = projectItem,
					ItemCommand = new ETransmitItemCommand(projectItem)
				});

			}

			// Family loading is offered for .rfa files outside project-role folders only.
			if (ext == ".rfa" && projectItem.ParentFolder.FolderRole != FolderRole.Project)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Load_family, Parameter = projectItem, ItemCommand = new LoadFamilyCommand(projectItem) });
			}

			if (!string.IsNullOrEmpty(ext) && ImportCadCommand.SupportedExt.Contains(ext))
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Import_document, Parameter = projectItem, ItemCommand = new ImportCadCommand(projectItem) });
			}

			// Link entries require the parent folder to use a mapped local folder with a non-empty
			// path. Each Attach*Command set is checked on its own, so an extension listed in
			// several sets produces several entries, each with its own separator.
			if (!string.IsNullOrEmpty(ext) && projectItem.ParentFolder.UsesMappedLocalFolder &&
				!string.IsNullOrEmpty(projectItem.ParentFolder.MappedLocalFolder))
			{
				if (AttachRvtCommand.SupportedExt.Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_Revit, Parameter = projectItem, ItemCommand = new AttachRvtCommand(projectItem) });
				}
				if (AttachIfcCommand.SupportedExt.Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_IFC, Parameter = projectItem, ItemCommand = new AttachIfcCommand(projectItem) });
				}
				if (AttachCadCommand.SupportedExt.Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_CAD, Parameter = projectItem, ItemCommand = new AttachCadCommand(projectItem) });
				}
				if (AttachMarkupCommand.SupportedExt.Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_DWF_Markup, Parameter = projectItem, ItemCommand = new AttachMarkupCommand(projectItem) });
				}
				if (AttachPointCloudCommand.SupportedExt.Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Link_Point_Cloud, Parameter = projectItem, ItemCommand = new AttachPointCloudCommand(projectItem) });
				}
			}

			// This entry ignores the extension; it depends only on the item being a Revit Server
			// item and the server being valid.
			if (projectItem.IsRevitServerItem() && Application.Instance.RevitServer.IsValid)
			{
				items.Add(ContextMenuItem.Separator);
				items.Add(new ContextMenuItem
				{
					Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Document_Properties,
					Parameter = projectItem,
					ItemCommand = new RevitServerItemPropertiesCommand(projectItem)
				});
			}
		}

		/// <summary>
		/// Offers the load-family and import entries for an attachment. The attachment itself is
		/// the Parameter, but the commands are built on its ProjectItem. Unlike
		/// AddProjectItemMenuItems, the extension is read from RepositoryPath first and from
		/// OriginalName second.
		/// </summary>
		private void AddAttachmentMenuItems(List<ContextMenuItem> items, Attachment attach)
		{
			var pi = attach.ProjectItem;

			// file can be not completed
			if (pi.Document != null)
			{
				// get file type
				string ext = Utils.RevitUtils.TryToLower(System.IO.Path.GetExtension(pi.Document.RepositoryPath));
				if (string.IsNullOrEmpty(ext))
					ext = Utils.RevitUtils.TryToLower(System.IO.Path.GetExtension(pi.Document.OriginalName));

				if (ext == ".rfa" && pi.ParentFolder.FolderRole != FolderRole.Project)
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Load_family, Parameter = attach, ItemCommand = new LoadFamilyCommand(pi) });
				}

				// Only null is excluded here; an empty extension still reaches the Contains check.
				if (ext != null && ImportCadCommand.SupportedExt.Contains(ext))
				{
					items.Add(ContextMenuItem.Separator);
					items.Add(new ContextMenuItem { Name = LocalizedStrings.PwdiProjectCmdHandler_AddProjectItemMenuItems_Import_document, Parameter = attach, ItemCommand = new ImportCadCommand(pi) });
				}
			}
		}

		/// <summary>
		/// Inrerface implementation
		/// </summary>
		public void AddCustomItemsToMenu(NamedObject obj, List<ContextMenuItem> items)
		{
			// check
			if (obj == null || items == null) return;

			// testing folder
			var folder = obj as ProjectFolder;
			// The three type tests are separate ifs that append to the caller's list in place; an
			// object of none of these types leaves the list unchanged.
			if (folder != null) AddFolderMenuItems(items, folder);

			// testing item
			var item = obj as ProjectItem;
			// Items without a Document get no entries, because AddProjectItemMenuItems reads
			// Document unconditionally.
			if (item != null && item.Document != null) AddProjectItemMenuItems(items, item);

			// testing attachment
			var attach = obj as Attachment;
			// Attachments need a ProjectItem, because AddAttachmentMenuItems dereferences it.
			if (attach != null && attach.ProjectItem != null) AddAttachmentMenuItems(items, attach);
		}

		// Add command to internal list
		void AddCommand(ICmdHandler cmdh)
		{
			Dictionary<System.Type, ICmdHandler> dict;
			// Creates the inner map when the first handler for a command id arrives; later
			// handlers for the same id share that map.
			if (!_handlers.TryGetValue(cmdh.Id, out dict))
			{
				dict = new Dictionary<System.Type, ICmdHandler>();
				_handlers.Add(cmdh.Id, dict);
			}
			dict.Add(cmdh.Type, cmdh);
		}

		// Internal function for access to handlers for commands
		private ICmdHandler GetCommandHandler(CommandId cId, System.Type itemType)
		{
			Dictionary<System.Type, ICmdHandler> dict;
			if (!_handlers.TryGetValue(cId, out dict)) return null;

			// get handler for current type
			ICmdHandler rv;
			dict.TryGetValue(itemType, out rv);
			// Falls back only one level, to the direct base type. A class that derives directly
			// from a registered type finds its handler, but a class one level further down does
			// not.
			if (rv == null && null != itemType.BaseType)
				dict.TryGetValue(itemType.BaseType, out rv);

			return rv;
		}

		#region Interface ICommandObserver function implementation

		/// <summary>
		/// Returns true when the command, the parameter or a matching handler is missing. Otherwise
		/// it returns the handler's answer, which can be null, since the base handler's default
		/// CanExecute returns null.
		/// </summary>
		public bool? CanExecute(PwdiProjectPresentation.ObservableCommand command, object parameter)
		{
			// if no handler then exit
			if (command == null || null == parameter) return true;

			// getting command handler
			var cmdh = GetCommandHandler(command.CommandId, parameter.GetType());
			// The cast below assumes the parameter is a NamedObject; any other object throws
			// InvalidCastException.
			if (null == cmdh) return true;

			// let's ask handler
			return cmdh.CanExecute((NamedObject)parameter);
		}

		/// <summary>
		/// Uses the same lookup as CanExecute; with no handler the command is allowed to start.
		/// </summary>
		public bool WillStart(PwdiProjectPresentation.ObservableCommand command, object parameter)
		{
			// if no handler then exit
			if (command == null || null == parameter) return true;

			// getting command handler
			var cmdh = GetCommandHandler(command.CommandId, parameter.GetType());
			if (null == cmdh) return true;

			// let's ask handler
			return cmdh.WillStart((NamedObject)parameter);
		}

		/// <summary>
		/// Uses the same lookup again; when no handler matches, nothing happens.
		/// </summary>
		public void Ended(PwdiProjectPresentation.ObservableCommand command, object parameter)
		{
			// if no handler then exit
			if (command == null || null == parameter) return;

			// getting command handler
			var cmdh = GetCommandHandler(command.CommandId, parameter.GetType());
			if (null == cmdh) return;

			// let's ask handler
			cmdh.Ended((NamedObject)parameter);
		}
		#endregion

		/// <summary>
		/// Custom editing of mapping objects
		/// </summary>
		/// <param name="editable"></param>
		/// <returns></returns>
		public Window GetCustomEditor(object editable)
		{
			// A ProjectInfoVm gets a five-page wizard: template, properties, locations, project
			// mapping and environment mapping. The properties and locations pages share projInfo
			// as their view model, and Finish is allowed from the locations page onward.
			var projInfo = editable as ProjectInfoVm;
			if (projInfo != null)
			{

				// The template page starts with IsNone set to true.
				var vm = new ProjectTemplateInfoVm {ProjInfo = projInfo, IsNone = true};

				// Each mapping page works on a new Mapping of its own type, not on an existing
				// one.
				var vmPMap = new TemplateProjMappingVm(null, projInfo, new Mapping { Type = MappingType.ProjToTemplate });
				var vmEMap = new TemplateProjMappingVm(null, projInfo, new Mapping { Type = MappingType.EnvToTemplate });

				var wz = new GenericWizard {
					MsgProvider = Ump.Provider,
					VM = new PWDIWizardVm {
						WizTitle = PwdiProjectPresentation.LocalizedStrings.ProjWiz_WindowTitle,
						WizPages = new List<WizPageVm>(new[] {
							new WizPageVm 
							{ 
								PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_TemplatePageTitle,
								ContentControl = new PwdiProjectPresentation.ProjectEditors.ProjectWizard1Template(),
								PageContentVm = vm,
								PageActor = new PwdiProjectPresentation.ProjectEditors.ProjectWizard1TemplateActor(vm)
							},
							new WizPageVm 
							{ 
								PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_PropertiesPageTitle,
								ContentControl = new PwdiProjectPresentation.ProjectEditors.ProjectWizard2Props(),
								PageContentVm = projInfo,
								PageActor = new PwdiProjectPresentation.ProjectEditors.ProjectWizard2PropsActor(projInfo)
							},
							new WizPageVm 
							{ 
								PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_LocationsPageTitle,
								ContentControl = new PwdiProjectPresentation.ProjectEditors.ProjectWizard3Locations(),
								AllowFinish = true,
								PageContentVm = projInfo,
								PageActor = new PwdiProjectPresentation.ProjectEditors.ProjectWizard3LocationsActor(projInfo)
							},
							new WizPageVm
							{
								PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_ProjMappingPageTitle,
								ContentControl = new ProjectEditors.ProjectWizard4PrjMappings(),
								AllowFinish = true,
								PageContentVm = vmPMap,
								PageActor = new ProjectEditors.ProjectWizard4PrjMappingsActor(vmPMap)
							},
							new WizPageVm
							{
								PageHeader = PwdiProjectPresentation.LocalizedStrings.ProjWiz_EnvMappingPageTitle,
								ContentControl = new ProjectEditors.ProjectWizard5EnvMappings(),
								AllowFinish = true,
								PageContentVm = vmEMap,
								PageActor = new ProjectEditors.ProjectWizard5EnvMappingsActor(vmEMap)
							}
						})
					}
				};

				return wz;

			}

			// Any object that is neither a ProjectInfoVm nor a Mapping yields null, and so does a
			// Mapping of any other type.
			var mapping = editable as Mapping;
			if (mapping == null) return null;

			if (mapping.Type == MappingType.EnvToTemplate)
			{
				// Passes the active Revit document when one is open, otherwise null. The window is
				// set as the model's ParentWindow and then gets the model as its DataContext.
				var model = new MappingViewModel(Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null,
					Application.Instance.ProjectDocument.Project, mapping);

				var win = new MappingWindow();
				model.ParentWindow = win;
				win.DataContext = model;
				return win;
			}

			if (mapping.Type == MappingType.ProjToTemplate)
			{
				// Built the same way as the environment case, with the project-mapping view model
				// and window.
				var model = new ProjectMappingViewModel(Application.Instance.UIApp.ActiveUIDocument != null ? Application.Instance.UIApp.ActiveUIDocument.Document : null,
					Application.Instance.ProjectDocument.Project, mapping);

				var win = new ProjectMappingWindow();
				model.ParentWindow = win;
				win.DataContext = model;
				return win;
			}

			return null;
		}
	}
}
