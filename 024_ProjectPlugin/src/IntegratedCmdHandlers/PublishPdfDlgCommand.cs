/*
 * Command that publishes views of the active Revit document as PDF into a given project folder.
 * Execute checks the folder and the printer, prepares the local output folder and builds a dialog
 * hook that matches the printer. It then runs Revit's Print command between PrintHandler.WillStart
 * and PrintHandler.Ended, so printed views are collected and then published.
 */
using System;
using System.Linq;
using PwdiProjectPresentation;
using PwdiProject;
using Autodesk.Revit.UI;
using Application = ProjectPlugin.Application;
using Autodesk.Revit.DB;
using System.Windows;
using System.IO;
using ProjectWise.Integrations.Common.Utils;
using ProjectPlugin.Utils;
using DmsApi;
using System.Windows.Controls;
using System.Windows.Forms;
using ProjectPlugin;

namespace ProjectPlugin.IntegratedCmdHandlers
{
	public class PublishPdfDlgCommand : ObservableCommand
	{
		ProjectFolder _folder;
		bool _printToSingleFile;

		public PublishPdfDlgCommand(ProjectFolder folder, bool printToSingle)
		{
			_folder = folder;
			_printToSingleFile = printToSingle;
		}

		/// <summary>
		/// True only when there is a folder and an active document, and the folder is mapped to a
		/// LocalCache, ProjectShare or PW repository. It is false while
		/// RenderDlgHook.HaveRenderedView is true.
		/// </summary>
		public override bool CanExecute(object parameter)
		{
			if ( _folder != null && Application.Instance.UIApp.ActiveUIDocument != null && _folder.MappedRepositoryFolder != null)
			{
				if ( (_folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.LocalCache)
					|| (_folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
					|| (_folder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW))
				{
					return !RenderDlgHook.HaveRenderedView;
				}
			}
			return false;
		}

		public override void Execute(object parameter)
		{
			using(new InCommandState(Application.Instance.ProjectViewModel))
			using ( new ScopesLogger())
			{
				// Checked again because conditions may have changed since the command was enabled.
				if ( !CanExecute(_folder))
					return;

				if ( !Application.Instance.ProjectDocument.Document.Exists)
				{
					PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
					return;
				}

				var doc = Application.Instance.UIApp.ActiveUIDocument.Document;

				using ( var funlock = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _folder) { viewModelGetter = () => Application.Instance.ProjectViewModel })
				{
					// If the folder can no longer be resolved, _folder becomes null.
					// RaiseCanExecuteChanged then makes the UI ask again, and CanExecute returns
					// false.
					_folder = funlock.Folder;
					if ( _folder == null)
					{
						PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);

						RaiseCanExecuteChanged();
						return;
					}
					Application.Instance.TrackFeatureUsage(ProjectPlugin.FeatureTrackingIds.PublishPDF);


					// The project's default printer is used if it is still supported. If not, the
					// user may go on with the first supported printer. If no default is set, the
					// user is asked to accept the first available one. Declining stops the
					// command.
					string printer = _folder.Project.DefaultPdfPrinter;

					if ( !string.IsNullOrEmpty(printer))
					{
						if ( !PrinterRegistry.GetSupportedPrinters().Contains(printer))
						{
							//Printer was set or configured  before but now not found on system?
							if ( PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_,
								printer), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.YesNo, MessageBoxImage.Error) == MessageBoxResult.No)
								return;
							printer = PrinterRegistry.GetSupportedPrinters().FirstOrDefault();
						}
					} else
					{
						string availprinter = printer = PrinterRegistry.GetSupportedPrinters().FirstOrDefault();
						if ( !string.IsNullOrEmpty(availprinter))
						{
							// No printer configured, there is some supported printers available
							if ( PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishPdfCommand_Execute_NoDefaultPrinter, availprinter),
								LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.YesNo, MessageBoxImage.Error) == MessageBoxResult.No)
								return;
							printer = availprinter;
						}
					}

					// This is reached when no supported printer exists. For example, a default is
					// set but FirstOrDefault returns null.
					if ( string.IsNullOrEmpty(printer))
					{
						PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_publish_to_PDF_because_there_are_no_supported_PDF_printers_installed_on_your_system, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}

					string printFilePath = _folder.GetLocalPath(true);
					if ( string.IsNullOrEmpty(printFilePath) )
					{
						PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}
					// Slashes become backslashes. The folder is created if it is missing, and any
					// failure is reported as a missing output folder.
					printFilePath = printFilePath.Replace("/", "\\");

					try
					{
						if ( !Directory.Exists(printFilePath) )
						{
							Directory.CreateDirectory(printFilePath);
						}
					} catch
					{
						PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}

					var docFileName = System.IO.Path.GetFileNameWithoutExtension(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);

					PrintPdfWndHook printHook;
					// The native export printer name selects ExportPdfDialogHook; any other
					// printer selects PrintDialogHook.
					if ( printer == RevitNativeExportPdfLocationHook.PrinterName)
					{
						printHook = new ExportPdfDialogHook();
					} else
					{
						printHook = new PrintDialogHook();
					}

					printHook.ProjectName = string.IsNullOrEmpty(docFileName) ? Application.Instance.UIApp.ActiveUIDocument.Document.Title : docFileName;

					printHook.PredefinedProjectFolder = _folder;
					printHook.PrinterToUse = printer;

					if ( printHook.PrintOutputHook != null)
					{
						printHook.PrintOutputHook.Dispose();
						printHook.PrintOutputHook = null;
					}
					// GetHook may return null, so Preprocess runs only when an output hook exists.
					printHook.PrintOutputHook = PrinterRegistry.GetHook(printer);
					if (printHook.PrintOutputHook != null)
					{
						printHook.PrintOutputHook.Preprocess();
					}

					// WinHooks stays installed for the whole run so the print dialog can be
					// caught. Because WillStart receives printHook, it reuses that hook and
					// creates no window hook of its own. SendMessage returns only after the main
					// window has processed the WM_COMMAND, and Ended runs after that to publish.
					using ( var hook = new PrintHandler() { Application = Application.Instance })
					{
						using ( new WinHooks(printHook))
						{
							hook.WillStart(printHook);
							var postCmdPrint = RevitCommandId.LookupPostableCommandId(PostableCommand.Print);
							Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(postCmdPrint.Id), IntPtr.Zero);

							hook.Ended(null);
						}
					}
					// NeedUpdate is cleared when the application is no longer alive.
					if ( !ProjectPlugin.Application.Instance.IsAlive)
					{
						funlock.NeedUpdate = false;
					}
				}
			}
		}
	}
}
