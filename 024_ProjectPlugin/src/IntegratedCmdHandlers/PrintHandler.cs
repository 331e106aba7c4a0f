/*
 * Drives one print or PDF-export run in Revit so that its output can be published into a project
 * folder. WillStart picks or builds the dialog hook that carries the run's settings, hides the
 * project browser pane if it is shown, and subscribes to the view-printed, file-exported and
 * dialog-showing events. While Revit prints, ControlledApplication_ViewPrinted passes each printed
 * view to ViewPrintedHelper.Process, and RevitDlgShowingHandler answers or replaces Revit's own
 * print task dialogs. Ended unsubscribes, publishes the collected output through the hook's
 * PrintOutputHook and restores the pane. Call WillStart and Ended on the same instance, because
 * Ended uses the hook that WillStart stored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PwdiProjectPresentation;
using DmsApi;
using Autodesk.Revit.UI;
using ProjectWise.Integrations.Common.Utils;
using System.IO;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB;
using System.Windows;
using ProjectPlugin.Utils;
using System.Windows.Controls;
using Microsoft.Win32;
using System.Windows.Forms;
using static ProjectPlugin.Utils.Extenstions;
using PwdiProject;
using System.Drawing.Imaging;
using System.Diagnostics;
using Autodesk.Revit;
using ProjectPlugin;

namespace ProjectPlugin.IntegratedCmdHandlers
{
	/// <summary>
	/// Revit command processing class
	/// </summary>
	class PrintHandler : CommandHandler
	{
		/// <summary>
		/// Window hook created only by WillStart's fallback branch; it is owned and disposed here,
		/// by Ended or Dispose.
		/// </summary>
		private WinHooks _hook;
		/// <summary>
		/// Records that WillStart hid the browser pane, so Ended shows it again only in that case.
		/// </summary>
		private bool _hidePanel;
		/// <summary>
		/// True while this handler shows its own replacement task dialog, so that a dialog-showing
		/// event raised in that time returns at the first check.
		/// </summary>
		private bool _ignoreOwnMessage;
		// this field is used to store the EventHandler obtained from subscribing to the ViewPrinted event

		readonly EventHandler<ViewPrintedEventArgs> _viewPrintedHandler;
		/// <summary>
		/// Delegates are stored once in the constructor, so subscribing and unsubscribing use the
		/// same instances.
		/// </summary>
		readonly EventHandler<FileExportedEventArgs> _fileExportedHandler;
		EventHandler<DialogBoxShowingEventArgs> _revitDlgShowingHandler;
		/// <summary>
		/// Hook shared by every handler here: it holds the selected project folder and the
		/// PrintOutputHook that collects rendered files.
		/// </summary>
		PrintPdfWndHook _printDlgHook;

		public PrintHandler()
			: base()
		{
			_viewPrintedHandler = ControlledApplication_ViewPrinted;
			_fileExportedHandler = ControlledApplication_FileExported;
			_revitDlgShowingHandler = RevitDlgShowingHandler;
			_hidePanel = false;
			_ignoreOwnMessage = false;
		}

		/// <summary>
		/// Always returns null, and does nothing when no project document is open. If the parameter
		/// is a PrintDialogHook or an ExportPdfDialogHook, that hook is reused and the caller keeps
		/// its window hook. Otherwise a new PrintDialogHook is made and this handler creates and
		/// owns a WinHooks for it.
		/// </summary>
		public override bool? WillStart(object parameter)
		{
			if ( Application.Instance.ProjectDocument == null)
				return null;

			using ( new ScopesLogger())
			{
				_hidePanel = false;
				var pwBrowser = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);
				if ( parameter is PrintDialogHook)
				{
					_printDlgHook = parameter as PrintDialogHook;
				} else if ( parameter is ExportPdfDialogHook)
				{
					_printDlgHook = parameter as ExportPdfDialogHook;
				} else
				{
					// For an unsaved document PathName is empty, so the document title is used as
					// the project name instead.
					var docFileName = System.IO.Path.GetFileNameWithoutExtension(Application.UIApp.ActiveUIDocument.Document.PathName);
					_printDlgHook = new PrintDialogHook()
					{
						ProjectName = string.IsNullOrEmpty(docFileName) ? Application.UIApp.ActiveUIDocument.Document.Title : docFileName
					};

					_hook = new WinHooks(_printDlgHook);
				}

				// The pane stays hidden while printing; _hidePanel lets Ended restore it.
				if ( pwBrowser != null && pwBrowser.IsShown())
				{
					pwBrowser.Hide();
					_hidePanel = true;
				}

				// Subscribed only after _printDlgHook is set, because every handler reads it.
				Application.Documents.ViewPrinted += _viewPrintedHandler;
				Application.Documents.FileExported += _fileExportedHandler;
				ProjectPlugin.Application.Instance.DialogBoxShowing += _revitDlgShowingHandler;

				return null;
			}
		}

		public override void Ended(object parameter)
		{
			if ( Application.Instance.ProjectDocument == null)
				return;

			using ( new InCommandState(Application.Instance.ProjectViewModel))
				using ( new ScopesLogger())
				{
					// Unsubscribing first keeps any later events from reaching the handlers during
					// postprocessing.
					Application.Documents.ViewPrinted -= _viewPrintedHandler;
					Application.Documents.FileExported -= _fileExportedHandler;
					ProjectPlugin.Application.Instance.DialogBoxShowing -= _revitDlgShowingHandler;

					// Publishing needs both an output hook and a chosen folder; otherwise only the
					// cleanup below runs.
					if ( _printDlgHook.PrintOutputHook != null && _printDlgHook.SelectedProjectFolder != null)
					{

						using ( var funlock = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _printDlgHook.SelectedProjectFolder) { viewModelGetter = () => Application.Instance.ProjectViewModel })
						{
							// The folder is replaced by the one ProjectFolderUpdated resolves. A
							// null result means it could not be found, and an error box is shown
							// instead of publishing.
							_printDlgHook.SelectedProjectFolder = funlock.Folder;
							if ( _printDlgHook.SelectedProjectFolder != null)
							{
								_printDlgHook.PrintOutputHook.Postprocess(_printDlgHook.SelectedProjectFolder);
								// Cancelling is turned off once Postprocess has returned.
								_printDlgHook.PrintOutputHook.ProgressDlg.EnableCancelling = false;

								// NeedUpdate is set only when at least one file was published,
								// together with a marquee stage for updating the folder content.
								if ( _printDlgHook.PrintOutputHook.PublishedFiles > 0)
								{

									_printDlgHook.PrintOutputHook.ProgressDlg.InitStage(LocalizedStrings.UpdatingFolderContent, ProgressBarStyle.Marquee, 0, false);
									funlock.NeedUpdate = true;
								}
							} else
							{
								PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishPdfCommand_Execute_Cannot_find_the_folder_in_project, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
							}
						}

						// Disposing and clearing the output hook here means Dispose finds nothing
						// left to release.
						if ( _printDlgHook.PrintOutputHook != null)
						{
							_printDlgHook.PrintOutputHook.Dispose();
							_printDlgHook.PrintOutputHook = null;
						}
					}

					if ( _hook != null)
					{
						_hook.Dispose();
						_hook = null;
					}

					// The pane is shown again only if WillStart hid it and it is still hidden, and
					// then SetupPanels runs.
					if ( _hidePanel)
					{
						var pwBrowser = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);
						if ( pwBrowser != null && !pwBrowser.IsShown())
						{
							pwBrowser.Show();
							Application.Instance.SetupPanels();
						}
					}
				}
		}


		/// <summary>
		/// Handles one printed view. If there is no output hook, the event is ignored. A failed
		/// print marks the progress as cancelled.
		/// </summary>
		internal void ControlledApplication_ViewPrinted(object sender, ViewPrintedEventArgs e)
		{
			using ( new ScopesLogger())
			{
				if ( _printDlgHook.PrintOutputHook == null)
					return;

				if ( e.Status != RevitAPIEventStatus.Succeeded)
				{
					_printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
					return;
				}
				//Get the view and the view's attributes
				if ( e.TotalViews == 0)
					return;

				// TotalFiles is set from the first event only. For example, with TotalViews 5 the
				// first event sets TotalFiles to 5 and starts a blocks stage with a maximum of 5;
				// later events skip this step.
				if ( _printDlgHook.PrintOutputHook.TotalFiles == 0)
				{
					_printDlgHook.PrintOutputHook.TotalFiles = e.TotalViews;
					_printDlgHook.PrintOutputHook.ProgressDlg.InitStage(string.Format(LocalizedStrings.PDFPublish_Stage_2, _printDlgHook.PrintOutputHook.RenderedFiles, _printDlgHook.PrintOutputHook.TotalFiles), ProgressBarStyle.Blocks, _printDlgHook.PrintOutputHook.TotalFiles, true);
				}

				// After cancellation, views are still reported but are no longer processed.
				if ( _printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled)
					return;

				ViewPrintedHelper.Process(_printDlgHook.PrintOutputHook, e.View, _printDlgHook.SelectedProjectFolder);
			}
		}

		internal void ControlledApplication_FileExported(object sender, FileExportedEventArgs e)
		{
		}

		/// <summary>
		/// Acts only during a run that has an output hook. Dialogs with an id are matched against
		/// the four ids below. Dialogs with no id but with a message are compared with Revit
		/// resource strings.
		/// </summary>
		private void RevitDlgShowingHandler(object sender, DialogBoxShowingEventArgs e)
		{
			string sepaleFileDlgId = "TaskDialog_Printing_Separate_Files";
			string replaceFileDlgId = "TaskDialog_Replace_File";
			string replaceFileDlgIdPlural = "TaskDialog_Replace_Multiple_Files";
			string noSheetsDlgId = "TaskDialog_No_Views_Or_Sheets_Selected";
			if ( _printDlgHook.PrintOutputHook == null || _ignoreOwnMessage)
				return;

			string dlgId = "";
			// Defaults to No. This is the answer passed back if the replacement dialog gives no
			// other answer.
			int res = (int)DialogResult.No;

			TaskDialogShowingEventArgs tDlg = e as TaskDialogShowingEventArgs;

			dlgId = e.DialogId;
			// With no views or sheets selected the progress dialog stops. The separate-files
			// prompt is answered Yes without being shown.
			if ( dlgId.Equals(noSheetsDlgId) )
			{
				_printDlgHook.PrintOutputHook.ProgressDlg.Stop();
				return;
			} else if ( dlgId.Equals(sepaleFileDlgId) )
			{
				e.OverrideResult((int)TaskDialogResult.Yes);
			}

			if ( dlgId.Equals(replaceFileDlgId) || dlgId.Equals(replaceFileDlgIdPlural) )
			{
				Dictionary<string, string> replaceDlgProps = new Dictionary<string, string>();

				if ( dlgId.Equals(replaceFileDlgId) )
				{
					replaceDlgProps["filename"] = "";
					// The filename is the text between the first newline and ".pdf ". For example,
					// in "Header\nSheet A.pdf exists" the newline is at 6 and ".pdf " at 14, so
					// Substring(7, 7) gives "Sheet A". A newline at index 0 leaves the name empty.
					var messageStart = tDlg.Message.IndexOf("\n");
					var messageEnd = tDlg.Message.IndexOf(".pdf ");
					if ( messageStart > 0 && messageEnd > 0 && messageEnd > messageStart)
					{
						replaceDlgProps["filename"] = tDlg.Message.Substring(messageStart + 1, messageEnd - messageStart - 1);
					}
				} else
				{
					replaceDlgProps["filelist"] = "";

					// The document name comes from the file name without extension, or from the
					// title if the document is unsaved.
					string documentName = Application.UIApp.ActiveUIDocument.Document.Title;
					if ( !string.IsNullOrEmpty(Application.UIApp.ActiveUIDocument.Document.PathName) )
					{
						documentName = System.IO.Path.GetFileNameWithoutExtension(Application.UIApp.ActiveUIDocument.Document.PathName);
					}

					// Lists every PDF in the destination folder whose name starts with the
					// document name, one per line. For example, "Model" matches "Model - Sheet
					// 1.pdf".
					var files = Directory.GetFiles(_printDlgHook.PrintOutputHook.DestinationFolderPath, documentName + "*.pdf");
					foreach ( var file in files )
					{
						replaceDlgProps["filelist"] += file + "\r\n";
					}
				}

				// The flag is set around showStdTaskDialog, so any dialog-showing event raised for
				// this dialog returns early.
				_ignoreOwnMessage = true;
				res = (int)UIFrameworkServices.TaskDialogService.showStdTaskDialog(dlgId, replaceDlgProps, false);
				_ignoreOwnMessage = false;
				// A No answer stops the progress dialog. The answer is passed back to Revit in
				// either case.
				if ( (int)DialogResult.No == res )
				{
					_printDlgHook.PrintOutputHook.ProgressDlg.Stop();
				}

				e.OverrideResult(res);

			}

			if ( string.IsNullOrEmpty(dlgId) && tDlg != null && !string.IsNullOrEmpty(tDlg.Message))
			{

				var id = 39292;
				var id2 = 7644; //Export Complete
				var exportCancelledMsg = RevitUtils.GetRevitResourceString("revit.dll", id);
				// A message ending with this resource text asks the user to confirm cancellation,
				// unless SuppressCancelConfirmation is set. That flag is cleared after being used
				// once.
				if ( tDlg.Message.EndsWith(exportCancelledMsg) )
				{
					if ( _printDlgHook.PrintOutputHook.SuppressCancelConfirmation)
						res = (int)DialogResult.Yes;
					else
					{
						res = (int)PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(LocalizedStrings.CancelPublishConfirmationMsg, LocalizedStrings.Confirmation, MessageBoxButton.YesNo, MessageBoxImage.Question);
						if ( (int)DialogResult.Yes == res )
							_printDlgHook.PrintOutputHook.ProgressDlg.IsCancelled = true;
					}
					_printDlgHook.PrintOutputHook.SuppressCancelConfirmation = false;

					e.OverrideResult(res);
				} else if ( tDlg.Message.Length > 1)
				{
					string exportResult = RevitUtils.GetRevitResourceString("revitres.dll", id2);
					// The search starts before the last character, so a trailing period is
					// skipped. For "First part. Second part." the tail is ". Second part.", and
					// only that tail is compared with the message.
					int pointLastIndex = exportResult.LastIndexOf(".", exportResult.Length - 2);
					if ( pointLastIndex > 0)
					{
						var wildCompareFormat = exportResult.Substring(pointLastIndex, exportResult.Length - pointLastIndex);
						if ( tDlg.Message.EndsWith(wildCompareFormat))
						{
							_printDlgHook.PrintOutputHook.ProgressDlg.Stop();
						}
					}
				}
			}
		}


		/// <summary>
		/// Releases the window hook and the output hook if Ended has not already done so.
		/// </summary>
		public override void Dispose()
		{
			using ( new ScopesLogger())
			{
				if ( _hook != null)
				{
					_hook.Dispose();
					_hook = null;
				}
				if ( _printDlgHook != null && _printDlgHook.PrintOutputHook != null)
				{
					_printDlgHook.PrintOutputHook.Dispose();
					_printDlgHook.PrintOutputHook = null;
				}
			}
		}
	}
}
