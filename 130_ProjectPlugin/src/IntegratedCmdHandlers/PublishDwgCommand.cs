/*
 * Exports the active Revit project's sheets to DWG files in a project folder's local path, then
 * publishes those files through the folder's mapping. Execute collects printable sheets and sheet
 * sets and lets the user pick a set and an export setup. It then deletes old files with the same
 * name prefix, exports, and, for IsPwMapped folders, shortens overlong names through
 * ValidateFileNameLength and CropFileName. Exported files are split into each sheet's own file,
 * companion files matched to a sheet by name, and remaining files. Remaining files are published
 * first, then each sheet with its companions. One FileOperationDialogParams object is passed by
 * ref to every publish call, so a Skip moves to the next file and a Cancel ends the command.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using DmsApi;
using DmsApi.Interfaces;
using Messages = ZalteRenPresentation.Messages;
using ProjectPlugin.Utils;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Editors;
using ZalteRenPresentation.ZalteRen;
using Document = DmsApi.Document;
using Environment = DmsApi.Environment;
using IO = System.IO;

#endregion

namespace ProjectPlugin.IntegratedCmdHandlers
{
	/// <summary>
	/// Command bound to one ProjectFolder; Execute may replace the folder with the refreshed
	/// instance from ProjectFolderUpdated.
	/// </summary>
	public class PublishDwgCommand : ObservableCommand
	{
		/// <summary>
		/// Filled only for IsPwMapped folders, from the active DMS session, and used only when
		/// sheet attributes are written to published documents.
		/// </summary>
		private List<Environment> _environments;
		/// <summary>
		/// Target folder; CanExecute rejects null, so Execute also stops early if it is null.
		/// </summary>
		private ProjectFolder _folder;

		public PublishDwgCommand(ProjectFolder folder)
		{
			_folder = folder;
		}

		/// <summary>
		/// Requires a folder with a mapped repository folder and an open, non-family Revit
		/// document; Execute calls this again before doing anything.
		/// </summary>
		public override bool CanExecute(object parameter)
		{
			return _folder != null && Application.Instance.UIApp.ActiveUIDocument != null &&
					  _folder.MappedRepositoryFolder != null &&
					  Application.Instance.UIApp.ActiveUIDocument.Document != null &&
					  !Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument;
		}

		/// <summary>
		/// Returns the path unchanged unless the folder IsPwMapped and the file name exceeds 127
		/// characters. Otherwise it renames the file on disk to the first shorter name that is not
		/// taken and returns the new path, or returns an empty string if no free name was found.
		/// </summary>
		private string CropFileName(string originalFilePath)
		{
			if (!_folder.IsPwMapped)
				return originalFilePath;

			// Limit is on the file name with its extension, not on the full path.
			var maxFileNameLength = 127;
			if (System.IO.Path.GetFileName(originalFilePath).Length <= maxFileNameLength)
				return originalFilePath;

			var directoryPath = System.IO.Path.GetDirectoryName(originalFilePath);
			var filenameWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(originalFilePath);
			var extension = System.IO.Path.GetExtension(originalFilePath);
			var extensionLength = extension.Length;

			// Each pass shortens the candidate by one character. Example: a 140-character name
			// ending in ".dwg" first tries 123 characters plus ".dwg" (127). If that name exists,
			// it tries 122 plus ".dwg", down to a name of just ".dwg" when the limit equals the
			// extension length.
			while (maxFileNameLength >= extensionLength)
			{
				// Safe to cut: the name is known to be longer than the limit, so the stem is
				// longer than limit minus extension length.
				var newFilenameWithoutExtension = filenameWithoutExtension.Substring(0, maxFileNameLength - extensionLength);
				var newFileName = newFilenameWithoutExtension + extension;
				var newFilePath = IO.Path.Combine(directoryPath, newFileName);

				if (false == IO.File.Exists(newFilePath))
				{
					IO.File.Move(originalFilePath, newFilePath);
					return newFilePath;
				}

				maxFileNameLength--;
			}

			// Empty string signals that every shorter name was taken; the caller deletes the file
			// and reports it.
			return "";
		}

		/// <summary>
		/// Maps each file in publishFolder whose name starts with masterFileName to its path after
		/// CropFileName. Files that could not be shortened are reported, deleted and left out of
		/// the map.
		/// </summary>
		private Dictionary<string, string> ValidateFileNameLength(string publishFolder, string masterFileName)
		{
			var filesPairs = new Dictionary<string, string>();
			var files = IO.Directory.GetFiles(publishFolder, masterFileName + "*.*");

			foreach (var fileName in files)
			{
				var newFilePath = CropFileName(fileName);

				// Case-insensitive match means no rename happened, so the file maps to itself.
				if (string.Equals(newFilePath.ToLower(), fileName.ToLower()))
				{
					filesPairs.Add(fileName, fileName);
					continue;
				}

				if (string.IsNullOrEmpty(newFilePath))
				{
					Messages.Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_Publish_FileName_TooLong, fileName), true);
					IO.File.Delete(fileName);
					continue;
				}

				filesPairs.Add(fileName, newFilePath);
			}

			return filesPairs;

		}

		/// <summary>
		/// Order matters: export must finish before the folder listings below, and sheets are
		/// published after the remaining files so their documents can reference them.
		/// </summary>
		public override void Execute(object parameter)
		{
			using (new ScopesLogger())
			{
				// Re-checks state because the command may run after the document or folder
				// changed.
				if (!CanExecute(_folder)) return;
				if (!Application.Instance.ProjectDocument.Document.Exists)
				{
					Messages.Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted,
						LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Error);
					return;
				}
				var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
				var viewSet = new ViewSet();
				var filter = new ElementClassFilter(typeof(View));
				var collector = new FilteredElementCollector(doc);
				collector = collector.WherePasses(filter);
				// Only printable drawing sheets form the built-in "all sheets" set.
				foreach (View view in collector)
				{
					if (view.CanBePrinted && view.ViewType == ViewType.DrawingSheet)
						viewSet.Insert(view);
				}
				// The all-sheets entry is first, so it is the dialog's default selection.
				var viewSheetSetsVms =
				new List<ViewSheetSetVm>
				{
					new ViewSheetSetVm
					{
						Name = LocalizedStrings.PublishDWGCommand_Execute_All_Sheets,
						Sheets = viewSet,
					}
				};
				var viewsheetsetfilter = new ElementClassFilter(typeof(ViewSheetSet));
				var viewssheetsetcollector = new FilteredElementCollector(doc);
				// A sheet set whose views cannot be read is logged and left out instead of
				// aborting the command.
				foreach (ViewSheetSet viewss in viewssheetsetcollector.WherePasses(viewsheetsetfilter))
				{
					try
					{
						viewSheetSetsVms.Add(new ViewSheetSetVm
						{
							Name = viewss.Name,
							Sheets = viewss.Views
						});
					}
					catch
					{
						Messages.Ump.Provider.WriteWarning(string.Format(LocalizedStrings.PublishDwgCommand_Execute_Failed_to_access_view_sheet_set____0___, viewss.Name), true);
					}
				}


				// The first entry is a placeholder for built-in options; the options block below
				// compares against it to choose between defaults and a named predefined setup.
				var dwgSettings = new List<string> { LocalizedStrings.PublishDWGCommand_Execute__default_ };
				dwgSettings.AddRange(BaseExportOptions.GetPredefinedSetupNames(doc));

				var vm = new PublishDwgVm
				{
					DWGSettigsNames = dwgSettings,
					ViewSets = viewSheetSetsVms,
					SelectedViewSet = viewSheetSetsVms.FirstOrDefault(),
					SelectedDWGSetting = dwgSettings.FirstOrDefault()
				};

				var window = new PublishDWGSettings { PublishDWGVM = vm };

				var confirm = window.ShowDialog();
				// A dialog closed without a result counts as cancel.
				if (!confirm.GetValueOrDefault() || !confirm.HasValue) return;

				// From here viewSet means the user's chosen set; its Size decides naming below.
				viewSet = vm.SelectedViewSet.Sheets;
				var viewsToExport = new List<ElementId>();
				foreach (View sheet in vm.SelectedViewSet.Sheets)
					viewsToExport.Add(sheet.Id);

				if (0 == viewsToExport.Count)
				{
					Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Nothing_to_pub,
						LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Error);
					return;
				}
				// fp supplies the current folder instance; NeedUpdate is set only after a
				// successful export.
				using (var fp = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _folder))
				{
					fp.viewModelGetter = () => Application.Instance.ProjectViewModel;

					// The folder may have been removed from the project since the command was
					// created.
					_folder = fp.Folder;
					if (_folder == null)
					{
						Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Cannot_find_the_folder_in_project,
							LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Error);
						RaiseCanExecuteChanged();
						return;
					}

					Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishDWG, null);
					var publishToFolder = DmsExtenstions.GetLocalPath(_folder, true);
					if (string.IsNullOrEmpty(publishToFolder))
					{
						Messages.Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}

					try
					{
						if (!IO.Directory.Exists(publishToFolder))
							IO.Directory.CreateDirectory(publishToFolder);
					}
					catch
					{
						Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Cannot_resolve_the_destination_path,
							LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}

					// Default choice exports AutoCAD 2013 format with one file per view instead of
					// merged views.
					var options = vm.SelectedDWGSetting == dwgSettings.First() ?
						new DWGExportOptions
						{
							FileVersion = ACADVersion.R2013,
							MergedViews = false
						}
						: DWGExportOptions.GetPredefinedOptions(doc, vm.SelectedDWGSetting);
					// destinationName is the name passed to the export. destination is the prefix
					// used to find its output files.
					var destinationName = doc.Title;
					var destination = destinationName.Replace('.', '-');
					// Strips a trailing "rvt" left from the title. Example: "Tower.rvt" becomes
					// "Tower-rvt". With several sheets the prefix is "Tower-", since sheet names
					// follow a dash. With one sheet it is "Tower".
					var rvt = destination.LastIndexOf("rvt", StringComparison.Ordinal);
					if (-1 != rvt && destination.Length == rvt + "rvt".Length)
						destination = (viewSet.Size > 1) ? destination.Substring(0, rvt) : destination.Substring(0, rvt - 1);

					if (_folder.IsPwMapped)
						_environments = ((ISession)Dms.Provider).ActiveConnection.Environments;

					// Removes earlier output with this prefix so later listings see only this
					// export. Read-only files are cleared and retried, and a file that still
					// cannot be deleted only produces a warning.
					var dwgFiles = IO.Directory.GetFiles(publishToFolder, destination + "*.*");
					foreach (var file in dwgFiles)
					{
						try
						{
							IO.File.Delete(file);
						}
						catch
						{
							try
							{
								IO.File.SetAttributes(file, IO.File.GetAttributes(file) & ~IO.FileAttributes.ReadOnly);
								IO.File.Delete(file);
							}
							catch
							{
								Messages.Ump.Provider.WriteWarning(string.Format
															(LocalizedStrings.PublishDWGCommand_Execute_Failed_to_cleanup_, file), true);
							}
						}
					}

					// Export runs inside the browser command context helper.
					var exported = ZalteRenBrowserCommand.ExecuteInCommandContext(() => doc.Export(publishToFolder, destinationName, viewsToExport, options));

					if (false == exported)
					{
						Messages.Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Failed_to_export,
							LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Error);
						return;
					}
					fp.NeedUpdate = true;

					// Folders with neither mapping keep the files locally and stop here.
					if (!_folder.IsPwMapped && !_folder.IsProjectShareMapped)
						return;

					// Must run before the listings below so they see the shortened names. Keys are
					// the names the export produced, and values are the final paths.
					var pathsPaire = ValidateFileNameLength(publishToFolder, destination);

					string version = null;
					var publishedFilePaths = new List<string>();
					var notLinkedFilePaths = new List<string>();
					var viewSheetsByFileName = new Dictionary<View, string>();
					// Listing taken after cropping, so it holds final file names.
					var exportedFiles = IO.Directory.GetFiles(publishToFolder, destination + "*.*").ToList();
					foreach (View currentView in viewSet)
					{
						// Expected export name per sheet. With several sheets it is the title with
						// dots as dashes, a dash and the sheet's publishing title. With one sheet
						// it is the title itself, plus ".dwg".
						var publishPath = IO.Path.Combine(publishToFolder, (((viewSet.Size > 1) ? destinationName.Replace('.', '-') : destinationName)
							+ ((viewSet.Size > 1) ? ("-" + RevitUtils.GetTitleForPublishing(currentView)) : "")) + ".dwg");

						// The sheet is skipped when its file was not produced or was deleted for
						// an overlong name.
						if (false == pathsPaire.TryGetValue(publishPath, out var exportedSheetFileName))
							continue;
						viewSheetsByFileName.Add(currentView, exportedSheetFileName);

						var exportedSheetFileNameWithoutExtension = IO.Path.GetFileNameWithoutExtension(exportedSheetFileName).ToLower();
						string sheetNumber = "";
						try
						{
							var viewSheet = currentView as ViewSheet;
							if (null != viewSheet)
								sheetNumber = viewSheet.SheetNumber.Replace(".", "-").ToLower();
						}
						catch (Exception) { }

						// Marks this sheet's companion files so the next loop leaves them for the
						// per-sheet pass.
						foreach (var exportedFile in exportedFiles)
						{
							var exportedFileNameWithoutExtenstion = IO.Path.GetFileNameWithoutExtension(exportedFile).ToLower();
							if (string.Equals(exportedFile, exportedSheetFileName, StringComparison.CurrentCultureIgnoreCase))
								continue;

							// A companion either starts with the sheet file's name, or contains
							// both the view name and the sheet number with dots turned into
							// dashes.
							if (true == (exportedFileNameWithoutExtenstion.StartsWith(exportedSheetFileNameWithoutExtension)
									  || (exportedFileNameWithoutExtenstion.Contains(currentView.Name.ToLower())
										   && false == string.IsNullOrEmpty(sheetNumber)
										   && exportedFileNameWithoutExtenstion.Contains(sheetNumber))))
							{
								//files that already linked by another view sheet 
								notLinkedFilePaths.Add(exportedFile);
							}
						}
					}

					// Shared by ref across all publish calls below. lastFileOperation is read
					// after each call to act on the user's choice.
					var publishSettigns = new FileOperationDialogParams(FileOperation.UseVersion, true, true);

					var wasTracked = false;
					var publishedFiles = new Dictionary<string, string>();
					var publishedFilesReplacePaths = new Dictionary<string, string>();
					var files = IO.Directory.GetFiles(publishToFolder, destination + "*.*");
					// Publishes files that are neither a sheet file nor a companion. In the
					// IsPwMapped case they are collected in publishedFiles so every sheet can
					// reference them.
					foreach (var referencePath in files)
					{
						if (viewSheetsByFileName.Values.Any(m => (m.ToLower() == referencePath.ToLower())))
							continue;

						if (notLinkedFilePaths.Any(path => path.Equals(referencePath, StringComparison.OrdinalIgnoreCase)))
							continue;
						if (_folder.IsPwMapped)
						{
							string newId;
							var dwgFilePath = DmsExtenstions.PublishFile(_folder, referencePath, out newId, ref publishSettigns, false, version);
							// Skip leaves the file unpublished; Cancel returns from Execute,
							// abandoning all remaining files and sheets.
							if (publishSettigns.lastFileOperation == FileOperation.Skip)
								continue;
							if (publishSettigns.lastFileOperation == FileOperation.Cancel)
								return;

							if (!string.IsNullOrEmpty(dwgFilePath))
							{
								if (!publishedFiles.ContainsKey(dwgFilePath))
									publishedFiles.Add(dwgFilePath, referencePath);
							}
							else
							{
								Messages.Ump.Provider.WriteError(string.Format
																(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, referencePath), true);
								continue;
							}
							// A non-empty newId is recorded so existing references to this
							// document can be redirected to it in the sheet pass.
							if (false == string.IsNullOrEmpty(newId))
							{
								if (false == publishedFilesReplacePaths.ContainsKey(dwgFilePath))
									publishedFilesReplacePaths.Add(dwgFilePath, newId);
							}
							Dms.Provider.Document.UnLock(dwgFilePath, true);
						}
						else
						{
							// A null result from the share publish is a failure unless the user
							// chose Skip or Cancel.
							if (null == DmsExtenstions.PublishFileToShare(_folder, referencePath, ref publishSettigns))
							{
								if (publishSettigns.lastFileOperation == FileOperation.Skip)
									continue;
								if (publishSettigns.lastFileOperation == FileOperation.Cancel)
									return;
								Messages.Ump.Provider.WriteError(string.Format
																(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, referencePath), true);
								continue;
							}
						}

						// Version-on-publish usage is tracked at most once per run.
						if (publishSettigns.lastFileOperation == FileOperation.UseVersion && false == wasTracked)
						{
							Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
							wasTracked = true;
						}
						// Recording the path stops the sheet pass from publishing it again as a
						// companion.
						publishedFilePaths.Add(referencePath.ToLower());
					}

					if (exportedFiles.Count == 0)
						publishSettigns.multipleFiles = false;

					// Per sheet, publishes its companions and then the sheet file. For IsPwMapped
					// folders it also links the sheet's document to companions and to every
					// remaining file.
					foreach (var viewSheetPair in viewSheetsByFileName)
					{
						// Element ids of references added to this sheet count from 1 and restart
						// for each sheet.
						ulong referenceId = 1;
						var publishPath = viewSheetPair.Value;
						if (false == IO.File.Exists(publishPath))
							continue;

						// Added before the companion scan so this sheet's file is never treated as
						// another sheet's companion.
						publishedFilePaths.Add(publishPath.ToLower());

						var publishFileNameWithouExtenstion = IO.Path.GetFileNameWithoutExtension(publishPath);
						var publishedReferences = new Dictionary<string, string>();
						var publishedReferencesReplacePaths = new Dictionary<string, string>();
						string sheetNumber = "";
						try
						{
							var viewSheet = viewSheetPair.Key as ViewSheet;
							if (null != viewSheet)
								sheetNumber = viewSheet.SheetNumber.Replace(".", "-").ToLower();
						}
						catch (Exception) { }

						foreach (var exportedFile in exportedFiles)
						{
							var linkedFile = exportedFile;
							if (publishPath.ToLower() == linkedFile.ToLower())
								continue;
							// A file already published by an earlier sheet or by the
							// remaining-files pass is not published twice.
							if (publishedFilePaths.Contains(linkedFile.ToLower()))
								continue;

							var exportedFileNameWithoutExtenstion = IO.Path.GetFileNameWithoutExtension(linkedFile).ToLower();
							// Same matching rule as the companion scan above, applied to the final
							// sheet file name.
							if (exportedFileNameWithoutExtenstion.StartsWith(publishFileNameWithouExtenstion.ToLower())
												 || (exportedFileNameWithoutExtenstion.Contains(viewSheetPair.Key.Name.ToLower())
													  && false == string.IsNullOrEmpty(sheetNumber)
													  && exportedFileNameWithoutExtenstion.Contains(sheetNumber)))
							{
								//linked files to views
								if (_folder.IsPwMapped)
								{
									string newId;
									var dwgFilePath = DmsExtenstions.PublishFile(_folder, linkedFile, out newId, ref publishSettigns, false, version);

									if (publishSettigns.lastFileOperation == FileOperation.Skip)
										continue;
									if (publishSettigns.lastFileOperation == FileOperation.Cancel)
										return;
									if (!string.IsNullOrEmpty(dwgFilePath))
									{
										if (!publishedReferences.ContainsKey(dwgFilePath))
											publishedReferences.Add(dwgFilePath, linkedFile);
									}
									else
									{
										Messages.Ump.Provider.WriteError(string.Format
																		(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, linkedFile), true);

										continue;
									}
									if (false == string.IsNullOrEmpty(newId))
									{
										if (false == publishedReferencesReplacePaths.ContainsKey(newId))
											publishedReferencesReplacePaths.Add(dwgFilePath, newId);
									}
								}
								else
								{
									if (null == DmsExtenstions.PublishFileToShare(_folder, linkedFile, ref publishSettigns))
									{
										if (publishSettigns.lastFileOperation == FileOperation.Skip)
											continue;
										if (publishSettigns.lastFileOperation == FileOperation.Cancel)
											return;
										Messages.Ump.Provider.WriteError(string.Format
																		(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, linkedFile), true);
										continue;
									}
								}
								if (publishSettigns.lastFileOperation == FileOperation.UseVersion && false == wasTracked)
								{
									Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
									wasTracked = true;
								}
								publishedFilePaths.Add(linkedFile.ToLower());
							}
						}

						// The published name comes from the folder's naming rule applied to the
						// sheet's parameters.
						var attributes = RevitUtils.GetAttributes(viewSheetPair.Key.Parameters, false, true);
						publishPath = Extenstions.GetNameByRule(_folder, publishPath, attributes, true);
						if (_folder.IsPwMapped)
						{
							// If a document with this name already exists and can be locked, its
							// references are redirected to new ids before republishing.
							var sheetFile = DmsExtenstions.FindDocument(DmsExtenstions.GetFolder(_folder), IO.Path.GetFileName(publishPath));
							string sheetId;
							string sheetNewId;
							if (false == string.IsNullOrEmpty(sheetFile) && Dms.Provider.Document.Lock(sheetFile))
							{
								var references = Dms.Provider.References.GetDirectReferences(sheetFile);
								foreach (var reference in references)
								{
									string newId = null;
									// newId stays null when neither map has the id, so only
									// redirected references are updated.
									if (publishedReferencesReplacePaths.TryGetValue(reference.Odmaid, out newId))
										reference.Odmaid = newId;
									else if (publishedFilesReplacePaths.TryGetValue(reference.Odmaid, out newId))
										reference.Odmaid = newId;
									if (false == string.IsNullOrEmpty(newId))
									{
										// Redirected direct references become proxy references.
										if (reference.Type == ReferenceTypes.Direct)
											reference.Type = ReferenceTypes.Proxy;
										Dms.Provider.References.Update(sheetFile, reference);
									}
								}
								Dms.Provider.Document.SaveLocally(sheetFile);
								Dms.Provider.Document.UnLock(sheetFile, true);

								// The sheet is published only after the existing document was
								// saved and unlocked. Afterwards all direct references on that
								// document are removed.
								sheetId = DmsExtenstions.PublishFile(_folder, publishPath, out sheetNewId, ref publishSettigns, false, version);
								var newReferences = Dms.Provider.References.GetDirectReferences(sheetFile);
								foreach (var reference in newReferences)
								{
									Dms.Provider.References.Remove(sheetFile, reference);
								}
							}
							else
							{
								sheetId = DmsExtenstions.PublishFile(_folder, publishPath, out sheetNewId, ref publishSettigns, false, version);
							}

							if (publishSettigns.lastFileOperation == FileOperation.Skip)
								continue;
							if (publishSettigns.lastFileOperation == FileOperation.Cancel)
								return;
							if (string.IsNullOrEmpty(sheetId))
							{
								Messages.Ump.Provider.WriteError(string.Format
																(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, publishPath), true);
								continue;
							}

							// Companions are added as proxy references and unlocked here, after
							// publishing, unlike remaining files, which were unlocked when
							// published.
							foreach (var pair in publishedReferences)
							{
								Dms.Provider.References.Add(sheetId, new ReferenceInformation
								{
									ElementID = referenceId++,
									Odmaid = pair.Key,
									Type = ReferenceTypes.Proxy
								});
								Dms.Provider.Document.UnLock(pair.Key, true);
							}

							// Every sheet gets proxy references to all remaining files published
							// earlier in this run.
							foreach (var pair in publishedFiles)
							{
								Dms.Provider.References.Add(sheetId, new ReferenceInformation
								{
									ElementID = referenceId++,
									Odmaid = pair.Key,
									Type = ReferenceTypes.Proxy
								});
							}

							// Writes the sheet's parameters to its document using the environments
							// cached earlier, then releases the lock.
							RevitUtils.AttributesToDmsDocument(attributes, sheetId, _folder, _environments);
							Dms.Provider.Document.UnLock(sheetId, true);
						}
						else
						{
							// Share-mapped folders get the sheet file only; no references are
							// recorded.
							if (null == DmsExtenstions.PublishFileToShare(_folder, publishPath, ref publishSettigns))
							{
								if (publishSettigns.lastFileOperation == FileOperation.Skip)
									continue;
								if (publishSettigns.lastFileOperation == FileOperation.Cancel)
									return;
								Messages.Ump.Provider.WriteError(string.Format
																(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, publishPath), true);
								continue;
							}
						}

						if (publishSettigns.lastFileOperation == FileOperation.UseVersion && false == wasTracked)
						{
							Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish, null);
							wasTracked = true;
						}
					}
				}
			}
		}
	}
}
