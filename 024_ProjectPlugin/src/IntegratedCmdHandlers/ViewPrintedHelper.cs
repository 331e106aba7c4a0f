/*
 * Turns Revit's print output into files published in project folders. Process runs for each
 * printed view: it works out the output file path and records it, with the view's parameters, in
 * the output hook's ViewsToPrint, then advances the progress dialog. PublishView takes one
 * finished file and its attributes. It checks that the file exists and, if needed, that it is not
 * locked. It then imports or publishes the file according to the folder's mapping and counts it in
 * PublishedFiles.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using PwdiProjectPresentation;
using System.IO;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB.Events;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using System.Windows;
using ProjectPlugin.Utils;
using System.Management;
using System.Diagnostics;
using System.Xml.XPath;
using static ProjectPlugin.Utils.Extenstions;
using System.Xml.Xsl;
using UIFrameworkServices;
using DmsApi;
using System.Windows.Forms;
using Environment = DmsApi.Environment;

namespace ProjectPlugin.IntegratedCmdHandlers
{
	internal static class ViewPrintedHelper
	{
		/// <summary>
		/// Returns true only when a file was created in the target. A missing or locked file, a
		/// cancel or skip in dialogParams, or a failed import returns false.
		/// </summary>
		public static bool PublishView(string filepath, PrintOutputHookBase printhook, Dictionary<string, string> attributes, PwdiProject.ProjectFolder folder, ref PwdiProjectPresentation.Editors.FileOperationDialogParams dialogParams)
		{
			using ( new ScopesLogger())
			{
				if ( !File.Exists(filepath))
				{
					PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__does_not_exist, Path.GetFileName(filepath)), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
					return false;
				}

				// Opening the file for write while sharing read fails if another process holds it.
				// That failure shows an error and returns false.
				if ( printhook.NeedsUnlockedFile)
				{
					FileStream testStream = null;
					try
					{
						testStream = File.Open(filepath, FileMode.Open, FileAccess.Write, FileShare.Read);
					} catch ( Exception )
					{
					}
					finally
					{
						if ( testStream == null)
						{
							PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_File__0__is_locked_by_some_application, Path.GetFileName(filepath)), LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
						}
					}
					if ( testStream == null)
					{
						return false;
					}
					testStream.Close();
				}

				string revitUserAlias = null;
				string message = "";
				string importedDocGuid = "";
				bool fileCreated = false;

				// With no project folder, the file is imported into the Dms folder resolved from
				// DestinationFolderPath. Success means a non-empty document guid.
				if ( folder == null)
				{
					Folder outFolder = printhook.DestinationFolderPath.GetFolderWithConnectionSwitch();
					if ( !Folder.IsNullOrNotDms(outFolder))
					{
						importedDocGuid = outFolder.ImportFileCreateVersion(filepath, out message, true, true, revitUserAlias);
					}

					if ( !string.IsNullOrEmpty(importedDocGuid) )
						fileCreated = true;
				} else
				{
					if ( printhook.CreateSeparateFiles )
					{
						// For separate files, the path is rewritten by the folder's naming rule
						// using the view attributes.
						filepath = folder.GetFilePathByRule(filepath, attributes);
					}

					if ( folder.IsPwMapped)
					{
						importedDocGuid = folder.PublishFile(filepath, out message, ref dialogParams, false, revitUserAlias);
						// Cancel or Skip in the file-operation dialog stops this file without an
						// error.
						if ( dialogParams.lastFileOperation == PwdiProjectPresentation.Editors.FileOperation.Cancel  ||
							 dialogParams.lastFileOperation == PwdiProjectPresentation.Editors.FileOperation.Skip )
							return false;
						
						if ( string.IsNullOrEmpty(importedDocGuid))
						{
							PwdiProjectPresentation.Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.ViewPrintedHelper_PublishView_Failed_to_publish_to_pw_0, filepath));
							return false;
						}
						// Attributes are applied only when both ApplyAttributes and
						// CreateSeparateFiles are set. If that fails, the error is logged and
						// publishing goes on.
						try
						{
                            if (printhook.ApplyAttributes && printhook.CreateSeparateFiles)
                            {
                                ProjectPlugin.Utils.RevitUtils.AttributesToDmsDocument(attributes, importedDocGuid, folder);
                            }
						} catch
						{
							PwdiProjectPresentation.Messages.Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes);
							Dms.Provider.WriteError("Cannot apply the attributed to:" + importedDocGuid);
						}
                        if (!ProjectPlugin.Application.Instance.IsAlive)
						{
							Dms.Provider.WriteError("Application was closed, cannot continue publish");
							return false;
						}
						// The document is unlocked after import. A failed unlock is logged, but
						// the file still counts as created.
						if ( !Dms.Provider.Document.UnLock(importedDocGuid, true) )
						{
							PwdiProjectPresentation.Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, Path.GetFileName(filepath).ToLower(), true));
						}
						fileCreated = true;

					} else if ( folder.IsProjectShareMapped)
					{

						// Project-share folders count a file when PublishFileToShare returns
						// non-null, and local folders when PublishFileToLocal returns a non-empty
						// path. A folder with none of the three mappings creates nothing.
						if ( folder.PublishFileToShare(filepath, ref dialogParams) != null)
							fileCreated = true;

					} else if ( folder.IsLocallyMapped)
					{
						fileCreated = ( !string.IsNullOrEmpty(folder.PublishFileToLocal(filepath, ref dialogParams)));
					}
				}

				if ( fileCreated)
				{
					printhook.PublishedFiles++;
				}
				return fileCreated;
			}
		}

		/// <summary>
		/// Builds the output path from one of two sources. Without PostponedCheckinFolder, the
		/// hook's CurrentDocumentPath gives the folder, the name and the extension, and the
		/// extension defaults to .pdf. With it, the path is that folder plus the document's path
		/// name or title, with " - " and the view title added for separate files. For example,
		/// D:\out, Model.rvt and a view titled A101 give D:\out\Model - A101.pdf.
		/// </summary>
		public static void Process(PrintOutputHookBase printhook, Autodesk.Revit.DB.View printedview, PwdiProject.ProjectFolder folder)
		{
			using ( new PwdiProjectPresentation.ScopesLogger())
			{
				string printExt = ".pdf";
				string printDocumentName = "";
				string printFilePath = "";
				string printFileName = "";

				// Pumps pending window messages before the view is handled.
				System.Windows.Forms.Application.DoEvents();

				if ( string.IsNullOrEmpty(printhook.PostponedCheckinFolder))
				{

					printExt = System.IO.Path.GetExtension(printhook.CurrentDocumentPath);
					printDocumentName = System.IO.Path.GetFileNameWithoutExtension(printhook.CurrentDocumentPath);
					printFilePath = System.IO.Path.GetDirectoryName(printhook.CurrentDocumentPath);

					if ( !string.IsNullOrEmpty(printDocumentName) && string.IsNullOrEmpty(printExt))
					{
						printExt = ".pdf";
					}
				} else
				{
					//Can occur only for print-to pdf-printers
					//Use revit title to construct file name
					printDocumentName = System.IO.Path.GetFileNameWithoutExtension(string.IsNullOrEmpty(printedview.Document.PathName) ? printedview.Document.Title : printedview.Document.PathName);
					printFilePath = printhook.PostponedCheckinFolder;

					if ( printhook.CreateSeparateFiles)
					{
						printFileName = " - " + printedview.GetTitleForPublishing();
					}
				}


				// If any part of the path is empty, an error names the current document path, the
				// title or "unknown document", and nothing is recorded.
				if ( string.IsNullOrEmpty(printExt) || string.IsNullOrEmpty(printDocumentName) || string.IsNullOrEmpty(printFilePath))
				{
					PwdiProjectPresentation.Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.ViewPrintedHelper_Process_Cannot_obtain_output_file_name_for__0__,
						string.IsNullOrEmpty(printhook.CurrentDocumentPath) ? (string.IsNullOrEmpty(printedview.Document.Title) ? "unknown document" : System.IO.Path.GetFileName(printedview.Document.Title)) : System.IO.Path.GetFileName(printhook.CurrentDocumentPath)),
						LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButton.OK, MessageBoxImage.Error);
					return;
				}

				string combinedFileName = System.IO.Path.Combine(printFilePath, printDocumentName + printFileName + printExt);
				
				// Invalid path characters are removed from the whole combined path.
				foreach (char c in Path.GetInvalidPathChars())
				{
					combinedFileName = combinedFileName.Replace(c.ToString(), "");
				}

				// ViewsToPrint is keyed by path, so a view that resolves to a path already
				// recorded is ignored. RenderedFiles therefore counts distinct files.
				if ( !printhook.ViewsToPrint.ContainsKey(combinedFileName))
				{
					var attributes = printedview.Parameters.GetAttributes(false, true);
					printhook.ViewsToPrint.Add(combinedFileName, attributes);
					printhook.RenderedFiles++;

					printhook.ProgressDlg.Value = printhook.RenderedFiles;
					printhook.ProgressDlg.Status = string.Format(LocalizedStrings.PDFPublish_Stage_2, printhook.RenderedFiles, printhook.TotalFiles);

					// The main window is made active again after each view is recorded.
					Win32.SetActiveWindow(Application.MainWindow);
				}
			}
		}
	}
}
