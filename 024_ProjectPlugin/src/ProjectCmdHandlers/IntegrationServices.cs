/*
 * Static services that other integrations on the machine call into Revit through. Path questions
 * go through GetAttachment, which matches a link path against the mapped local paths of the active
 * project item's attachments, and the result is used to open links. Link reloading, startup and
 * shutdown, ribbon setup and ribbon enabling are passed on to command handlers and to one shared
 * RevitApplication. The ribbon methods find the underlying Autodesk.Windows items by panel title
 * and localized button text. AddRibbonItems therefore has to create the buttons before
 * UpdateAllItems can find them.
 */
using ProjectPlugin.ProjectCmdHandlers;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.Utils
{
	/// <summary>
	/// Provides integration services that could be used by any other ProjectWise Design Integrations run on a machine
	/// </summary>
	public static class IntegrationServices
	{
		/// <summary>
		/// Looks only at a project item whose parent folder has the Attachments role, and skips
		/// attachments with no ProjectItem. Both paths are normalised with GetFullPath and compared
		/// ignoring case, so "C:\Work\x\..\Link.rvt" matches a mapped "c:\work\link.rvt". Returns
		/// the first match, or null.
		/// </summary>
		private static Attachment GetAttachment(Document doc, string path)
		{
			using (new ScopesLogger())
			{
				var openDoc = RevitUtils.GetProjectItem(doc, true, true, false);
				if (openDoc != null && openDoc.ParentFolder.FolderRole == FolderRole.Attachments)
				{
					var fullPath = Path.GetFullPath(path);
					foreach (var attachment in openDoc.Attachments.Where(att => att.ProjectItem != null))
					{
						bool isVersionInUrl;
						var attachPath = Application.Instance.ProjectDocument.GetMappedPath(attachment.ProjectItem, false, out isVersionInUrl, false);
						// An empty mapped path is skipped here, because GetFullPath would throw on
						// it.
						if (!string.IsNullOrEmpty(attachPath) && String.Compare(Path.GetFullPath(attachPath),
							fullPath, true) == 0)
						{
							return attachment;
						}
					}
				}
				return null;
			}
		}

		/// <summary>
		/// Determines if document is stored in a Project and it is downloaded as Document
		/// </summary>
		/// <param name="doc"></param>
		/// <returns></returns>
		public static bool IsDocumentBelongToAdvancedProject(Document doc)
		{
			using (new ScopesLogger())
			{
				// Either an associated project or a resolvable project item is enough to return
				// true.
				return RevitUtils.GetAssociatedProject(doc) != null ||
					RevitUtils.GetProjectItem(doc, false, false, false) != null;
			}
		}
		
		/// <summary>
		/// Determines if a specified path blongs to an attachment in Project
		/// </summary>
		/// <param name="doc"></param>
		/// <param name="path"></param>
		/// <returns></returns>
		public static bool IsProjectLink(Document doc, string path)
		{
			using (new ScopesLogger())
			{
				return GetAttachment(doc, path) != null;
			}
		}

		public static bool OpenLink(Document doc, string path, bool eventContext)
		{
			using (new ScopesLogger())
			{
				var attachment = GetAttachment(doc, path);
				if (attachment != null)
				{
					// The first flag is true when the attachment's item carries a non-empty
					// Version. eventContext is passed through unchanged.
					var cmd = new OpenAttachmentCommandPwdiHandler(
						!string.IsNullOrEmpty(attachment.ProjectItem.Version), false, eventContext);

					// The result is whatever WillStart reports. It is false when no attachment
					// matched the path.
					return cmd.WillStart(attachment);
				}
			}
			return false;
		}

		public static bool SilentDocumentOpen { get; set; }

		public static bool CanReloadLinks
		{
			get
			{
				// Returns false with no active document, so availability checks never reach
				// GetProjectItem with null.
				if (Application.Instance.UIApp.ActiveUIDocument == null ||
					Application.Instance.UIApp.ActiveUIDocument.Document == null)
					return false;

				var item = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
				if (item == null)
					return false;

				var canExecute = new ReloadAllAttachmentCommandPwdiHandler().CanExecute(item);
				// Only an explicit true result from CanExecute enables reloading.
				return canExecute == true;
			}
		}

		public static void DoReloadLinks()
		{
			var item = RevitUtils.GetProjectItem(Application.Instance.UIApp.ActiveUIDocument.Document, false, false, false);
			if (item == null)
				return;

			var cmd = new ReloadAllAttachmentCommandPwdiHandler();
			// The reload runs through the handler's Ended step, using the same project item lookup
			// that CanReloadLinks checks.
			cmd.Ended(item);
		}

		/// <summary>
		/// A single instance shared by OnStartup and OnShutdown, so shutdown acts on the same
		/// object that started.
		/// </summary>
		private static RevitApplication _app = new RevitApplication();

		public static Result OnStartup(UIControlledApplication application)
		{
			return _app.OnStartup(application);
		}

		public static Result OnShutdown(UIControlledApplication application)
		{
			return _app.OnShutdown(application);
		}
		public static void AddRibbonItems(Autodesk.Windows.RibbonTab bentleyRibbon, RibbonPanel integrationPanel)
		{
			{
				var panel = integrationPanel;
				// Buttons name their commands by full type-name strings in this assembly, so
				// renaming those classes silently breaks the buttons.
				var path = Assembly.GetExecutingAssembly().Location;

				var uriPrefix = string.Format("pack://application:,,,/{0};component/", Path.GetFileNameWithoutExtension(path));

				var buttondata = new PushButtonData(LocalizedStrings.Project, LocalizedStrings.Project, path, "ProjectPlugin.PwdiProjectBrowserCommand");
				buttondata.AvailabilityClassName = "ProjectPlugin.PwdiProjectBrowserCommandAvailability";
				buttondata.LargeImage = new BitmapImage(new Uri(uriPrefix + "Images/project_32.png"));
				buttondata.Image = new BitmapImage(new Uri(uriPrefix + "Images/project_16.png"));
				buttondata.ToolTip = LocalizedStrings.Application_InitialiseUi_Open_project_window;
				var openProject = buttondata;
				panel.AddItem(openProject);

				buttondata = new PushButtonData(LocalizedStrings.Application_InitialiseUi_, LocalizedStrings.Application_InitialiseUi_, path, "ProjectPlugin.AttrToDocumentCommand");
				buttondata.LargeImage = new BitmapImage(new Uri(uriPrefix + "Images/attrtodocument_32.png"));
				buttondata.Image = new BitmapImage(new Uri(uriPrefix + "Images/attrtodocument_16.png"));
				buttondata.ToolTip = LocalizedStrings.Application_InitialiseUi_Updates_current_document_attributes;
				var updateAttributesToCurrentDocument = buttondata;
				panel.AddItem(updateAttributesToCurrentDocument);
				
				panel.AddSeparator();

				buttondata = new PushButtonData(LocalizedStrings.Application_InitialiseUi_Issues, LocalizedStrings.Application_InitialiseUi_Issues,
						   path, "ProjectPlugin.IrsCommand");
				buttondata.LargeImage = new BitmapImage(new Uri(uriPrefix + "Images/issues_32.png"));
				buttondata.Image = new BitmapImage(new Uri(uriPrefix + "Images/issues_16.png"));
				buttondata.ToolTip = LocalizedStrings.Application_InitialiseUi_Issues_Resolution_Service;
				var issues = buttondata;
				panel.AddItem(issues);

				panel.AddSeparator();
			}

			// add keytip to facilitate fast access by pressing key shortcuts
			foreach (Autodesk.Windows.RibbonPanel bentleyPanel in bentleyRibbon.Panels)
			{
				// The Revit RibbonPanel is located among the Autodesk.Windows panels by matching
				// Source.Title to its Name. Items are matched by their localized text, so key tips
				// follow the button captions. The loop stops after the first matching panel.
				if (bentleyPanel.Source.Title == integrationPanel.Name)
				{
					foreach (Autodesk.Windows.RibbonItem ribbonItem in bentleyPanel.Source.Items)
					{
						if (string.Equals(ribbonItem.Text, LocalizedStrings.Project))
							ribbonItem.KeyTip = "P";
						if (string.Equals(ribbonItem.Text, LocalizedStrings.Application_InitialiseUi_))
							ribbonItem.KeyTip = "A";
						if (string.Equals(ribbonItem.Text, LocalizedStrings.Application_InitialiseUi_Issues))
							ribbonItem.KeyTip = "S";
					}
					break;
				}
			}
		}
		/// <summary>
		/// Uses the same title and text matching as AddRibbonItems, so only the three named buttons
		/// change state. Other items in the panel are left untouched.
		/// </summary>
		public static void UpdateAllItems(Autodesk.Windows.RibbonTab bentleyRibbon, string panelName, bool isEnabled)
		{
			foreach (Autodesk.Windows.RibbonPanel bentleyPanel in bentleyRibbon.Panels)
			{
				if (bentleyPanel.Source.Title == panelName)
				{
					foreach (Autodesk.Windows.RibbonItem ribbonItem in bentleyPanel.Source.Items)
					{
						if (string.Equals(ribbonItem.Text, LocalizedStrings.Project))
							ribbonItem.IsEnabled = isEnabled;
						if (string.Equals(ribbonItem.Text, LocalizedStrings.Application_InitialiseUi_))
							ribbonItem.IsEnabled = isEnabled;
						if (string.Equals(ribbonItem.Text, LocalizedStrings.Application_InitialiseUi_Issues))
							ribbonItem.IsEnabled = isEnabled;
					}
					break;
				}
			}
		}

		public static IBasicIntegrationServices Basic { get; set; }

		/// <summary>
		/// Walks the top-level windows and keeps those owned by this process whose class name
		/// starts with "Afx". It returns the first of these that has a child whose class starts
		/// with "MDI", or IntPtr.Zero if none does.
		/// </summary>
		public static IntPtr FindMainAfxWindow()
		{
			var processId = Process.GetCurrentProcess().Id;

			foreach (IntPtr child in Win32.GetChildWindows(IntPtr.Zero))
			{
				uint pid;
				Win32.GetWindowThreadProcessId(child,out  pid);

				if (pid == processId
					&& Win32.GetClassName(child).StartsWith("Afx"))
				{
					if (Win32.GetChildWindows(child).Any(h => Win32.GetClassName(h).StartsWith("MDI")))
					{
						return child;
					}
				}
			}

			return IntPtr.Zero;
		}
	}
}
