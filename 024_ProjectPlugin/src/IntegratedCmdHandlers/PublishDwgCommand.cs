/*
 * Exports the sheets of the active Revit document to DWG files in a temporary folder, then
 * publishes them into the project folder given to the constructor, whether that folder maps to the
 * DMS, a project share or a local path. Execute runs PublishDwg, which calls a chain of steps that
 * each return a PublishResult and stops at the first one that isn't Ok. The steps share state
 * through fields: ShowDialog fills the view model, setups and failure list; RevitExportDwg sets
 * the base name; ValidExportedFilesNameLength sets the path mapping and file list; PublishFiles
 * reads all of them. The order of calls in PublishDwg must therefore be kept. PublishFiles first
 * publishes files not tied to any sheet, then each sheet's related files, and last the sheet's DWG
 * with references to those files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using DmsApi;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using View = Autodesk.Revit.DB.View;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Class presents Publish as Dwg command and all needed methods
    /// </summary>
    public class PublishDwgCommand : ObservableCommand
    {
        /// <summary>
        /// Subfolder name joined under the work directory or temp folder to build the file-info
        /// path used in the length checks.
        /// </summary>
        private const string _DMS_FOLDER_NAME = "dms";

        /// <summary>
        /// Suffix added to a file name to form its file-info path; the length checks measure that
        /// longer path rather than the file's own path.
        /// </summary>
        private const string _FILE_INFO_XML_EXTENSION = ".fileinfo.xml";
        /// <summary>
        /// Used only in CheckLongestPathName, to build the project file name that competes with the
        /// DWG name for the longest-name estimate.
        /// </summary>
        private const string _PROJECT_FILE_EXTENSION = ".PwdiProj";

        /// <summary>
        /// Set by RevitExportDwg from the document title and used as the prefix for finding
        /// exported files in the temp folder. Read by ValidExportedFilesNameLength and
        /// PublishFiles.
        /// </summary>
        private string _projectBaseName;

        /// <summary>
        /// The first entry is always the localized default label, followed by the document's
        /// predefined setup names. RevitExportDwg compares the selection with this first entry to
        /// decide between built-in options and a predefined setup.
        /// </summary>
        private List<string> _predefinedSetups;
        /// <summary>
        /// Temp-folder files whose names start with the base name, listed after cropping and
        /// deletion. PublishFiles matches related files against this list and sizes its progress
        /// with it.
        /// </summary>
        private List<string> _fileList;

        /// <summary>
        /// Recreated on each ShowDialog run, so failures from earlier runs don't carry over. Holds
        /// the file names that failed to publish; AllDocumentsPublished reports them.
        /// </summary>
        private List<string> _failedToPublish;
        /// <summary>
        /// Maps each exported file's original temp path to its path after cropping. Files deleted
        /// for being too long have no entry, so PublishFiles skips their sheets.
        /// </summary>
        private Dictionary<string, string> _filePathMapping;

        /// <summary>
        /// Holds the sheet set and DWG setup chosen in the dialog; later steps read the selection
        /// from it.
        /// </summary>
        private PublishDwgVm _publishDwgVm;

        /// <summary>
        /// Target folder, fixed at construction; CanExecute is false while it is null.
        /// </summary>
        private ProjectFolder _folder;

        public PublishDwgCommand(ProjectFolder folder)
        {
            _folder = folder;
        }

        /// <summary>
        /// Check whether command can execgute
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public override bool CanExecute(object parameter)
        {
            // The parameter is ignored. The checks are short-circuited in an order that avoids
            // null dereferences: the folder before its mapped repository folder, the active UI
            // document before its document. Family documents are excluded.
            return _folder != null &&
                   Application.Instance.UIApp.ActiveUIDocument != null &&
                   _folder.MappedRepositoryFolder != null &&
                   Application.Instance.UIApp.ActiveUIDocument.Document != null &&
                   !Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument;
        }

        /// <summary>
        /// Change File name length to appropriate size
        /// </summary>
        /// <param name="originalFilePath"></param>
        /// <returns></returns>
        private string CropFileName(string originalFilePath)
        {
            //DB column size is 128. One should be reserved for file infs.
            if (_folder.IsPwMapped)
            {
                // Only the file name with its extension is measured, not the whole path. Names of
                // 127 characters or fewer are returned unchanged, with no rename.
                int fileNameMaxLength = 127;
                if (Path.GetFileName(originalFilePath).Length <= fileNameMaxLength)
                    return originalFilePath;

                string dirName = Path.GetDirectoryName(originalFilePath);
                string fileName = Path.GetFileNameWithoutExtension(originalFilePath);
                string extension = Path.GetExtension(originalFilePath);

                // Tries ever shorter stems while keeping the extension. For ".dwg" (i = 4), the
                // first candidate keeps 123 stem characters for 127 in total, the next keeps 122,
                // and so on down to an empty stem. The first candidate that doesn't already exist
                // on disk wins.
                for (int i = extension.Length; fileNameMaxLength >= i; --fileNameMaxLength)
                {
                    string newFileName = fileName.Substring(0, fileNameMaxLength - i);
                    newFileName += extension;
                    newFileName = Path.Combine(dirName, newFileName);
                    if (!File.Exists(newFileName))
                    {
                        // The file is renamed on disk, so callers must use the returned path from
                        // now on.
                        File.Move(originalFilePath, newFileName);
                        return newFileName;
                    }
                }
                // An empty string tells ValidateFileNameLength that no free shorter name was
                // found.
                return "";
            }
            else
                return originalFilePath;
        }

        /// <summary>
        /// Check whether length of file path is too long
        /// </summary>
        /// <param name="publishFolder"></param>
        /// <param name="masterFileName"></param>
        /// <returns></returns>
        private Dictionary<string, string> ValidateFileNameLength(string publishFolder, string masterFileName)
        {
            Dictionary<string, string> filePathMapping = new Dictionary<string, string>();
            // The pattern is the base name followed by anything, so it picks up sheet DWGs and
            // every other exported file that shares the prefix.
            string[] files = Directory.GetFiles(publishFolder, masterFileName + "*.*");
            foreach (var file in files)
            {
                string newFile = CropFileName(file);
                // Case-insensitive comparison: a file whose name was left as it was maps to
                // itself.
                if (string.Equals(newFile.ToLower(), file.ToLower()))
                {
                    filePathMapping.Add(file, file);
                }
                else if (string.IsNullOrEmpty(newFile))
                {
                    // There is no free shorter name, so the file is logged and deleted. It then
                    // appears neither in the mapping nor in the file list built afterward, and is
                    // never published.
                    Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_Publish_FileName_TooLong, file), true);

                    File.Delete(file);
                }
                else
                { 
                    // The cropped file is keyed by its original path, so PublishFiles can find it
                    // from the name Revit would have written.
                    filePathMapping.Add(file, newFile);
                }
            }

            return filePathMapping;
        }

        /// <summary>
        /// Publish file as Dwg
        /// </summary>
        /// <param name="parameter"></param>
        public override void Execute(object parameter)
        {
           // All checks, dialogs and user messages happen inside PublishDwg; the parameter is not
           // used.
           PublishDwg();
        }

        /// <summary>
        /// Perform checks to ensure publish can execute
        /// </summary>
        /// <returns></returns>
        private PublishResult CanExecute()
        {
            // Reuses the public check, passing the folder as the ignored parameter. Unlike the
            // later steps, it shows no message when it fails.
            if (!CanExecute(_folder))
            {
                return PublishResult.CannotExecute;
            }

            return PublishResult.Ok;
        }

        private PublishResult ProjectDocumentExists()
        {
            // Runs before any dialog, so the user isn't asked for settings when the project
            // document has been removed.
            if (!Application.Instance.ProjectDocument.Document.Exists)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK,MessageBoxImage.Hand);

                return PublishResult.ProjectIsDeleted;
            }

            return PublishResult.Ok;
        }

        /// <summary>
        /// Show publish DWG dialog
        /// </summary>
        /// <returns></returns>
        private PublishResult ShowDialog()
        {
            var doc = Application.Instance.UIApp.ActiveUIDocument.Document;

            // Reset here so each run starts with an empty failure list.
            _failedToPublish = new List<string>();

            var viewSheets = new ViewSet();
            var viewFilter = new ElementClassFilter(typeof(View));
            // Collects every printable drawing sheet in the document to form the all-sheets set.
            foreach (View view in new FilteredElementCollector(doc).WherePasses(viewFilter))
            {
                if (view.CanBePrinted && (view.ViewType == ViewType.DrawingSheet))
                {
                    viewSheets.Insert(view);
                }
            }
            
            // The all-sheets entry goes first, so FirstOrDefault below makes it the default
            // selection.
            var viewSheetSets = new List<ViewSheetSetVm>
            {
                new ViewSheetSetVm
                {
                    Name = LocalizedStrings.PublishDWGCommand_Execute_All_Sheets,
                    Sheets = viewSheets
                }
            };

            //don't change order
            var viewSheetSetFilter = new ElementClassFilter(typeof(ViewSheetSet));
            // Saved view sheet sets come after the all-sheets entry. A set whose views can't be
            // read is logged as a warning and left out, instead of ending the run.
            foreach (ViewSheetSet viewSheetSet in new FilteredElementCollector(doc).WherePasses(viewSheetSetFilter))
            {
                try
                {
                    viewSheetSets.Add(new ViewSheetSetVm()
                    {
                        Name = viewSheetSet.Name,
                        Sheets = viewSheetSet.Views
                    });
                }
                catch
                {
                    Ump.Provider.WriteWarning(string.Format(LocalizedStrings.PublishDwgCommand_Execute_Failed_to_access_view_sheet_set____0___, viewSheetSet.Name), true);
                }
            }

            
            // The default label must stay first; RevitExportDwg treats a selection equal to the
            // first entry as a request for its built-in options.
            _predefinedSetups = new List<string>() { LocalizedStrings.PublishDWGCommand_Execute__default_ };
            _predefinedSetups.AddRange(BaseExportOptions.GetPredefinedSetupNames(doc));

            
            _publishDwgVm = new PublishDwgVm
            {
                DWGSettigsNames = _predefinedSetups,
                ViewSets = viewSheetSets,
                SelectedViewSet = viewSheetSets.FirstOrDefault(),
                SelectedDWGSetting = _predefinedSetups.FirstOrDefault()
            };

            var dlg = new PublishDWGSettings
            {
                PublishDWGVM = _publishDwgVm
            };

            // The dialog result is a nullable bool, so both false and null count as a cancel.
            if (dlg.ShowDialog() != true)
            {
                return PublishResult.DialogCancelled;
            }

            return PublishResult.Ok;
        }

        /// <summary>
        /// A selected set can hold no sheets, for example when the document has no printable
        /// sheets. The run then stops with a message instead of exporting nothing.
        /// </summary>
        private PublishResult HasViewsToExport()
        {
            // Nothing to publish
            if (0 == _publishDwgVm.SelectedViewSet.Sheets.Size)
            {
                Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Nothing_to_pub, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Hand);
                return PublishResult.NothingToPublish;
            }

            return PublishResult.Ok;
        }

        private PublishResult CanCreateTemporaryFolder(TemporaryFolder tempFolder)
        {
            // A null folder from TemporaryFolder.Create ends the run with a message. The using
            // block in PublishDwg accepts a null value.
            if (null == tempFolder)
            {
                Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Cannot_Create_Temporary_Folder, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Hand);
                
                return PublishResult.CannotCreateTemporaryFolder;
            }

            return PublishResult.Ok;
        }

        private string GetWorkDirPath()
        {
            // Share-mapped and locally mapped folders use their linked path; otherwise the DMS
            // folder's work directory is used. The result is empty when neither applies, and the
            // length checks then rest on the temp folder path alone.
            if (_folder.IsProjectShareMapped || _folder.IsLocallyMapped)
                return _folder.LinkedPath;

            if (DmsExtenstions.GetFolder(_folder) != null)
                return DmsExtenstions.GetFolder(_folder).WorkdirPath;

            return "";
        }

        private PublishResult CheckLongestPathName(TemporaryFolder tempFolder)
        {
            var doc = Application.Instance.UIApp.ActiveUIDocument.Document;

            // hack workaround for paths sent to DMS where one path is for temporary client local folder
            // and another is for DMS folder so they can be different length.
            var workdirPath = GetWorkDirPath();
            // Two name candidates are built: the project file name and the document title plus
            // ".dwg". The longer of the two is used, and the project file name wins a tie.
            var projectFileName = ((NamedObject)_folder).Name + _PROJECT_FILE_EXTENSION;
            var publishedFileExtension = doc.Title + ".dwg";
            // hack use longest base path name for temp folder and dms and longest file length 
            var tempFolderOrDmsFolderToUse = workdirPath.Length > tempFolder.Path.Length ? workdirPath : tempFolder.Path;
            var longestPublishedFileName = publishedFileExtension.Length > projectFileName.Length
                ? publishedFileExtension
                : projectFileName;

            string sFileInfoPath = Path.Combine(Path.Combine(tempFolderOrDmsFolderToUse, _DMS_FOLDER_NAME), longestPublishedFileName + _FILE_INFO_XML_EXTENSION);
            // This is only an estimate made before export; each exported file is checked again in
            // ValidExportedFilesNameLength.
            if (PathTooLong(sFileInfoPath))
            {
                return PublishResult.FileOrPathNameTooLong;
            }

            return PublishResult.Ok;
        }

        private bool PathTooLong(string path)
        {
            // 260 is the Windows MAX_PATH limit including the terminator, so a length of exactly
            // 260 already counts as too long. Each hit shows its own message box.
            bool pathToLong = path.Length >= 260;
            if (pathToLong)
            {
                Ump.Provider.MsgBox(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_Publish_File_Or_PathName_TooLong, path), LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Hand);
            }
            return pathToLong;
        }

        private PublishResult CanFindFolder(ProjectFolder _folder)
        {
            // The parameter hides the field, so this tests the updater's folder, not _folder.
            // RaiseCanExecuteChanged lets bound UI ask CanExecute again.
            if (null == _folder)
            {
                Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Cannot_find_the_folder_in_project, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Hand);
                RaiseCanExecuteChanged();
                return PublishResult.CannotFindFolder;
            }

            return PublishResult.Ok;
        }

        private PublishResult ProgressDialog_Start(ProgressDialog progressDlg)
        {
            progressDlg.Start();

            // Marquee style shows indeterminate progress, because the following steps don't report
            // counts. This step always returns Ok.
            progressDlg.InitStage(string.Format(LocalizedStrings.DWGPublish_Stage_1), ProgressBarStyle.Marquee, 0, false);

            return PublishResult.Ok;
        }

        private PublishResult RevitExportDwg(TemporaryFolder tempFolder, ProgressDialog progressDlg)
        {
            var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
            var viewSetToExport = _publishDwgVm.SelectedViewSet.Sheets;

            Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishDWG);
            
            // When the selection equals the default label, options are built in code; any other
            // name loads that predefined setup from the document.
            DWGExportOptions dwgOptions = _publishDwgVm.SelectedDWGSetting == _predefinedSetups.First() ?
                            new DWGExportOptions { FileVersion = ACADVersion.R2018, MergedViews = false } :
                            DWGExportOptions.GetPredefinedOptions(doc, _publishDwgVm.SelectedDWGSetting);

            string destinationName = doc.Title;

            // Check the base file name and strip off the ".rvt" or "." if either exist
            // file name can contain dots that shouldn't be removed
            _projectBaseName = destinationName.Replace('.', '-');

            int index = _projectBaseName.LastIndexOf("rvt", StringComparison.Ordinal);
            if ((-1 != index) && (_projectBaseName.Length == (index + "rvt".Length)))
            {
                if (viewSetToExport.Size > 1)
                {
                    _projectBaseName = _projectBaseName.Substring(0, index); 
                }
                else
                {
                    _projectBaseName = _projectBaseName.Substring(0, index - 1); 
                }
                
            }

            //get SelectedIds to export
            var viewsToExport = new List<ElementId>();
            // Collects the element ids of the selected sheets, which the export call takes as its
            // list of views.
            foreach (View view in _publishDwgVm.SelectedViewSet.Sheets)
            {
                viewsToExport.Add(view.Id);
            }

            // Export the dwg file
            progressDlg.InitStage(string.Format(LocalizedStrings.DWGPublish_Stage_2), ProgressBarStyle.Marquee, 0, false);

            // The export runs through ExecuteInCommandContext and writes into the temp folder
            // under the unchanged title. A false return shows a message and ends the run.
            if (!PwdiProjectBrowserCommand.ExecuteInCommandContext(() => doc.Export(tempFolder.Path, destinationName, viewsToExport, dwgOptions)))
            {
                Ump.Provider.MsgBox(LocalizedStrings.PublishDWGCommand_Execute_Failed_to_export, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Hand);
                return PublishResult.FailedToExport;
            }

            return PublishResult.Ok;
        }

        private PublishResult ValidExportedFilesNameLength(ProjectFolderUpdated updater, ProgressDialog progressDlg, TemporaryFolder tempFolder)
        {
            // NeedUpdate is set before any file work so the updater refreshes the folder after
            // publishing. It is cleared only in the too-long branch below.
            updater.NeedUpdate = true; 
            // Crops over-long names on disk and deletes the files that can't be cropped, before
            // the file list is built, so the list sees the final names.
            _filePathMapping = ValidateFileNameLength(tempFolder.Path, _projectBaseName);

            string workdirPath = GetWorkDirPath();   

            // Lists the temp files that share the base name, after cropping and deletion.
            _fileList = Directory.GetFiles(tempFolder.Path, _projectBaseName + "*.*").ToList();

            //check is there a file in dms folder or in temp folder with name which too long
            var tooLongFilesList = _fileList.Where(file => PathTooLong(Path.Combine(Path.Combine(workdirPath, _DMS_FOLDER_NAME), Path.GetFileName(file) + _FILE_INFO_XML_EXTENSION))
                                               || PathTooLong(Path.Combine(Path.Combine(tempFolder.Path, _DMS_FOLDER_NAME), Path.GetFileName(file) + _FILE_INFO_XML_EXTENSION)));
            // there is a file (s) name is too long and exceeds PW BD column size
            if (tooLongFilesList.Any())
            {
                // Each file's file-info path is checked under both the work directory and the temp
                // folder. Any and the || operator stop at the first long path, so only one message
                // box appears. On a hit, every listed file is deleted from the temp folder and
                // nothing is published.
                _fileList.ForEach(path =>
                {
                    File.Delete(Path.Combine(tempFolder.Path, Path.GetFileName(path)));
                });
                updater.NeedUpdate = false;
                return PublishResult.FileOrPathNameTooLong;
            }

            return PublishResult.Ok;
        }

        private PublishResult PublishFiles(TemporaryFolder tempFolder, ProgressDialog progressDlg)
        {
            // These out targets are reused across iterations: stLocalPath in the first pass,
            // stVersionPath for related files, stRemovablePath for sheet DWGs.
            string stLocalPath = null, stVersionPath = null, stRemovablePath = null;

            var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
            var viewSetToExport = _publishDwgVm.SelectedViewSet.Sheets;
            string destinationName = doc.Title;

            //key(in filePathMapping) is an old name, value it is a new one
            var assosiatedSheetsWithDwgFile = new Dictionary<View, string>();
            var exportedRelatedFilesList = new List<string>();
            var publishedFiles = new List<string>();

            foreach (View view in viewSetToExport)
            {
                // Rebuilds the name Revit writes. With several sheets: the title with dots as
                // hyphens, a hyphen, the sheet's publishing title, then ".dwg". "Tower.rvt" with
                // title T gives "Tower-rvt-T.dwg". With one sheet: just "Tower.rvt.dwg".
                var viewName = viewSetToExport.Size > 1 ? $"-{view.GetTitleForPublishing()}" : "";
                var filePath = Path.Combine(tempFolder.Path, $"{(viewSetToExport.Size > 1 ? destinationName.Replace('.', '-') : destinationName)}{viewName}.dwg");

                // Sheets whose expected file isn't in the mapping, because it wasn't exported or
                // was deleted as too long, get no DWG entry and no related files.
                if (_filePathMapping.TryGetValue(filePath, out string newSheetViewName))
                {
                    assosiatedSheetsWithDwgFile.Add(view, newSheetViewName);
                    string fileName = Path.GetFileNameWithoutExtension(newSheetViewName).ToLower();
                    string sheetNumber = "";

                    try
                    {
                        // The sheet number is lowercased with dots turned to hyphens, so it
                        // matches the form of exported names. It stays empty for views that aren't
                        // sheets or when reading it throws.
                        ViewSheet viewSheet = view as ViewSheet;
                        if (null != viewSheet)
                        {
                            sheetNumber = viewSheet.SheetNumber.Replace(".", "-").ToLower();
                        }
                    }
                    catch (Exception)
                    { }

                    foreach (var file in _fileList)
                    {
                        string relatedFileName = Path.GetFileNameWithoutExtension(file).ToLower();
                        if (!string.Equals(file, newSheetViewName, StringComparison.CurrentCultureIgnoreCase))
                        {
                            // && binds tighter than ||, so a file is related if its stem starts
                            // with the sheet DWG's stem, or if it contains both the view name and
                            // a non-empty sheet number. Example: "tower-rvt-t-detail" is related
                            // to "tower-rvt-t".
                            if (relatedFileName.StartsWith(fileName) || relatedFileName.Contains(view.Name.ToLower()) && !string.IsNullOrEmpty(sheetNumber) && relatedFileName.Contains(sheetNumber))
                            {
                                //temporary files have common path and we should use them to get lock
                                exportedRelatedFilesList.Add(file);
                            }
                        }
                    }
                }
            }

            // A single parameters object, starting with CreateVersion, is passed by ref to every
            // publish call in this method. Its lastFileOperation is read after each call to choose
            // skip, cancel or version tracking.
            var parameters = new FileOperationDialogParams(FileOperation.CreateVersion, true, true);

            bool hasTrackedPublishWithVersion = false;
            var localPathMapping = new Dictionary<string, string>();       //holds local path to dms path mapping, used for actualizing links for xref
            var versionPathMapping = new Dictionary<string, string>();     //holds version path mapping, used for actualizing links for embedded

            // Lists the temp folder again with the same prefix pattern, after cropping and
            // deletion.
            var files = Directory.GetFiles(tempFolder.Path, _projectBaseName + "*.*");

            progressDlg.Value = 0;
            // One progress step per file in this pass, plus one per file-list entry and one for
            // the DWG for each sheet. Example: 10 files and 3 sheets give 10 + 3 × (10 + 1) = 43.
            var filesCount = files.Length + (assosiatedSheetsWithDwgFile.Count * (_fileList.Count + 1));
            progressDlg.InitStage(string.Format(LocalizedStrings.DWGPublish_Stage_3), ProgressBarStyle.Continuous, filesCount, false);

            foreach (var referencePath in files)
            {
                ++progressDlg.Value;

                // workaround: if the file is there already in current project then we should not inherit Link from Project, just add available file link
                var fileIsAlreadyAvailable =
                    assosiatedSheetsWithDwgFile.Values.Any(f => f.ToLower() == referencePath.ToLower()) ||
                    exportedRelatedFilesList.Any(path => path.Equals(referencePath, StringComparison.OrdinalIgnoreCase));

                // Sheet DWGs and their related files are left to the per-sheet pass below, so this
                // pass publishes only files tied to no sheet.
                if (fileIsAlreadyAvailable)
                {
                    continue;
                }

                if (_folder.IsPwMapped)
                {
                    // For DMS-mapped folders PublishFile returns the DMS path. It is kept in
                    // localPathMapping so each sheet DWG later gets a LOCATE reference to it.
                    var dwgFilePath = _folder.PublishFile(referencePath, out stLocalPath, ref parameters);

                    // Skip and Cancel are checked before the returned path. Cancel ends the whole
                    // method and leaves files already published in place.
                    if (parameters.lastFileOperation == FileOperation.Skip)
                        continue;
                    if (parameters.lastFileOperation == FileOperation.Cancel)
                        return PublishResult.PublishLastOperationCancelled;

                    if (!string.IsNullOrEmpty(dwgFilePath))
                    {
                        if (!localPathMapping.ContainsKey(dwgFilePath))
                            localPathMapping.Add(dwgFilePath, referencePath);
                    }
                    else
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, referencePath), true);
                        _failedToPublish.Add(Path.GetFileName(referencePath));
                        continue;
                    }

                    // Keeps the version path per DMS path, so references on an existing sheet DWG
                    // can be redirected later.
                    if (!string.IsNullOrEmpty(stLocalPath) && !versionPathMapping.ContainsKey(dwgFilePath))
                        versionPathMapping.Add(dwgFilePath, stLocalPath);

                    // The published file is unlocked at once, before the sheet pass adds
                    // references to it.
                    Dms.Provider.Document.UnLock(dwgFilePath);
                }
                else
                {
                    bool filePublished;
                    // A share publish succeeds when the result is non-null; a local publish
                    // succeeds when the returned path is non-empty.
                    if (_folder.IsProjectShareMapped )
                    {
                        filePublished =  _folder.PublishFileToShare(referencePath, ref parameters) != null;
                    }
                    else
                    {
                        filePublished = !string.IsNullOrEmpty(_folder.PublishFileToLocal(referencePath, ref parameters));
                    }

                    if (!filePublished)
                    {
                        if (parameters.lastFileOperation == FileOperation.Skip)
                            continue;
                        if (parameters.lastFileOperation == FileOperation.Cancel)
                            return PublishResult.PublishLastOperationCancelled;

                        Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, referencePath), true);
                        _failedToPublish.Add(Path.GetFileName(referencePath));
                        continue;
                    }
                }

                // Feature use is tracked at most once per run, whichever pass first creates a
                // version.
                if (parameters.lastFileOperation == FileOperation.CreateVersion && !hasTrackedPublishWithVersion)
                {
                    Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
                    hasTrackedPublishWithVersion = true;
                }

                // Stored lowercased, so the Contains checks in the sheet pass ignore case.
                publishedFiles.Add(referencePath.ToLower());
            }

            // With no exported files listed, the multiple-files flag is cleared before the sheet
            // pass.
            if (_fileList.Count == 0)
                parameters.multipleFiles = false;

            foreach (var relatedSheets in assosiatedSheetsWithDwgFile)
            {
                // Numbers the ElementIDs of references added to this sheet's DWG, restarting at 1
                // for each sheet.
                ulong iSequential = 1;
                var filePath = relatedSheets.Value;

                // A sheet whose DWG isn't on disk is skipped without a message.
                if (File.Exists(filePath))
                {
                    // Marked published before the related-file loop, so that loop skips the DWG
                    // itself.
                    publishedFiles.Add(filePath.ToLower());

                    string filePath1 = Path.GetFileNameWithoutExtension(filePath);

                    Dictionary<string, string> links;
                    // localPath2VersionPath maps each related file's DMS path to its temp path and
                    // drives the references added from this sheet's DWG. publishPath2LocalPath
                    // feeds the redirect of an existing DWG's references.
                    Dictionary<string, string> localPath2VersionPath = new Dictionary<string, string>();
                    Dictionary<string, string> publishPath2LocalPath = new Dictionary<string, string>();

                    string sheetNumber = "";

                    try
                    {
                        ViewSheet viewSheet = relatedSheets.Key as ViewSheet;
                        if (null != viewSheet)
                        {
                            sheetNumber = viewSheet.SheetNumber.Replace(".", "-").ToLower();
                        }
                    }
                    catch (Exception)
                    { }

                    // Progress moves once per list entry even when the file is skipped, which
                    // keeps it in step with the total computed above.
                    foreach (var file in _fileList)
                    {
                        ++progressDlg.Value;

                        // Files already published in the first pass or for an earlier sheet are
                        // skipped. A file related to two sheets is therefore published, and
                        // referenced, only for the first one.
                        if (filePath.ToLower() == file.ToLower() || publishedFiles.Contains(file.ToLower()))
                            continue;

                        string fileName = Path.GetFileNameWithoutExtension(file).ToLower();

                        // Same relation test as when the related files were gathered: a stem
                        // prefix, or both the view name and the sheet number.
                        if (fileName.StartsWith(filePath1.ToLower())
                         || fileName.Contains(relatedSheets.Key.Name.ToLower()) && !string.IsNullOrEmpty(sheetNumber) && fileName.Contains(sheetNumber))
                        {
                            if (_folder.IsPwMapped)
                            {
                                // Related files go to the DMS first, so their paths exist when the
                                // sheet DWG's references are added.
                                var dwgFilePath = _folder.PublishFile(file, out stVersionPath, ref parameters);

                                if (parameters.lastFileOperation == FileOperation.Skip)
                                    continue;
                                if (parameters.lastFileOperation == FileOperation.Cancel)
                                    return PublishResult.PublishLastOperationCancelled;

                                if (!string.IsNullOrEmpty(dwgFilePath))
                                {
                                    if (!localPath2VersionPath.ContainsKey(dwgFilePath))
                                        localPath2VersionPath.Add(dwgFilePath, file);
                                }
                                else
                                {
                                    Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, file), true);
                                    _failedToPublish.Add(Path.GetFileName(file));
                                    continue;
                                }

                                if (!string.IsNullOrEmpty(stVersionPath) && !publishPath2LocalPath.ContainsKey(stVersionPath))
                                    publishPath2LocalPath.Add(dwgFilePath, stVersionPath);
                            }
                            else
                            {
                                bool filePublished;
                                if (_folder.IsProjectShareMapped)
                                {
                                    filePublished = _folder.PublishFileToShare(file, ref parameters) != null;
                                }
                                else
                                {
                                    filePublished = !string.IsNullOrEmpty(_folder.PublishFileToLocal(file, ref parameters));
                                }

                                if (!filePublished)
                                {
                                    if (parameters.lastFileOperation == FileOperation.Skip)
                                        continue;
                                    if (parameters.lastFileOperation == FileOperation.Cancel)
                                        return PublishResult.PublishLastOperationCancelled;

                                    Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, file), true);
                                    _failedToPublish.Add(Path.GetFileName(file));
                                    continue;
                                }
                            }

                            if (parameters.lastFileOperation == FileOperation.CreateVersion && !hasTrackedPublishWithVersion)
                            {
                                Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
                                hasTrackedPublishWithVersion = true;
                            }

                            publishedFiles.Add(file.ToLower());
                        }
                    }

                    // Attributes come from project information when the mapping source starts with
                    // the document title, and from the sheet's parameters otherwise. Without a
                    // mapping they are empty.
                    if (null != _folder.AttributeMapping)
                    {
                        if (_folder.AttributeMapping.Source.StartsWith(doc.Title))
                            links = doc.ProjectInformation.Parameters.GetAttributes(false, true);
                        else
                            links = relatedSheets.Key.Parameters.GetAttributes(false, true);
                    }
                    else
                    {
                        links = new Dictionary<string, string>();
                    }

                    // From here on, filePath is whatever path the folder's rule produces from the
                    // attributes, and later steps publish that path.
                    filePath = _folder.GetFilePathByRule(filePath, links);

                    // Cancellation is checked once per sheet, between its related files and its
                    // DWG.
                    if (progressDlg.IsCancelled)
                    {
                        return PublishResult.ProgressCancelled;
                    }

                    ++progressDlg.Value;

                    if (_folder.IsPwMapped)
                    {
                        // workaround: on publishing view to the DMS folder sometimes DWG file path is same to existing file path and user is
                        // is declining to overwrite. 
                        // step 1: lock the existing DWG in the dms folder.  Store ddms file path
                        // step 2: change overwrite file link to rolE_DWGtARGET
                        // step 3: publish DWG
                        // step 4: remove fileBeingOverwrittenLink from temp DWG
                        // step 5: unlock ddms file
                        
                        // step 1:
                        var fileName = Path.GetFileName(filePath);
                        // Looks for a document with the same file name already in the DMS folder.
                        var existingDwgFile = DmsExtenstions.FindDocument(DmsExtenstions.GetFolder(_folder), fileName);
                        string dwgFilePath;

                        // The redirect in steps 2 to 4 happens only when such a document exists
                        // and can be locked; otherwise the DWG is published directly.
                        if (!string.IsNullOrEmpty(existingDwgFile) && Dms.Provider.Document.Lock(existingDwgFile))
                        {
                            // step 2
                            foreach(var reference in Dms.Provider.References.GetDirectReferences(existingDwgFile))
                            {
                                string newDmsPath = null;
                                // References to files just republished are pointed at their new
                                // paths, looking first in this sheet's related files and then in
                                // the first-pass files. When neither matches, newDmsPath stays
                                // null and the reference is not updated.
                                if (publishPath2LocalPath.TryGetValue(reference.Odmaid, out newDmsPath))
                                {
                                    reference.Odmaid = newDmsPath;
                                }
                                else if (versionPathMapping.TryGetValue(reference.Odmaid, out newDmsPath))
                                {
                                    reference.Odmaid = newDmsPath;
                                }

                                if (!string.IsNullOrEmpty(newDmsPath))
                                {
                                    // A redirected file-relative reference becomes LOCATE before
                                    // it is updated.
                                    if (reference.Type == ReferenceTypes.FILE_RELATIVE)
                                    {
                                        reference.Type = ReferenceTypes.LOCATE;
                                    }
                                    Dms.Provider.References.Update(existingDwgFile, reference);
                                }
                            }

                            // save the change so that it is not treated as if checkout performed by other user
                            // unlock the file to prevent the issue: CWE-667: Improper Locking
                            Dms.Provider.Document.SaveLocally(existingDwgFile);
                            // The existing document is saved locally and unlocked before
                            // publishing.
                            Dms.Provider.Document.UnLock(existingDwgFile);

                            // step 3
                            dwgFilePath = _folder.PublishFile(filePath, out stRemovablePath, ref parameters);

                            // step 4
                            foreach (var reference in Dms.Provider.References.GetDirectReferences(existingDwgFile))
                            {
                                // After publishing, every direct reference on the existing
                                // document is removed.
                                Dms.Provider.References.Remove(existingDwgFile, reference);
                            }
                        }
                        else
                        {
                            dwgFilePath = _folder.PublishFile(filePath, out stRemovablePath, ref parameters);
                        }

                        // Skip and Cancel are checked only after the publish call, for both paths
                        // above.
                        if (parameters.lastFileOperation == FileOperation.Skip)
                            continue;
                        if (parameters.lastFileOperation == FileOperation.Cancel)
                            return PublishResult.PublishLastOperationCancelled;

                        if (string.IsNullOrEmpty(dwgFilePath))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_to_pw, filePath), true);
                            _failedToPublish.Add(Path.GetFileName(filePath));
                            continue;
                        }

                        // The sheet DWG gets a LOCATE reference to each related file, and each
                        // related file is then unlocked. A failed unlock is logged and does not
                        // stop the loop.
                        foreach (var localToRemotePath in localPath2VersionPath)    //updates inclusions, files added to existing list
                        {
                            Dms.Provider.References.Add(dwgFilePath,
                                new ReferenceInformation()
                                {
                                    ElementID = iSequential++,
                                    Odmaid = localToRemotePath.Key,
                                    Type = ReferenceTypes.LOCATE
                                });


                            if (!Dms.Provider.Document.UnLock(localToRemotePath.Key))
                            {
                                // hack checkin of backuped file immediately line as soon as reference maintained. ojne can revert to old version.
                                Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, Path.GetFileName(localToRemotePath.Value).ToLower()), true);
                            }
                        }

                        // Every first-pass file is referenced too, so each sheet DWG points to all
                        // files that aren't tied to a sheet.
                        foreach (var publishedPath in localPathMapping)  //adds references to the other published files
                        {
                            Dms.Provider.References.Add(dwgFilePath,
                                new ReferenceInformation()
                                {
                                    ElementID = iSequential++,
                                    Odmaid = publishedPath.Key,
                                    Type = ReferenceTypes.LOCATE
                                });
                        }

                        try
                        {
                            // Environments come from the active connection. Any failure to apply
                            // attributes is logged to both providers and does not stop publishing.
                            List<DmsApi.Environment> environments = null;
                            if (_folder.IsPwMapped)
                            {
                                environments = Dms.Provider.ActiveConnection.Environments;
                            }

                            ProjectPlugin.Utils.RevitUtils.AttributesToDmsDocument(links, dwgFilePath, _folder,
                                environments);
                        }
                        catch //ignore failure to update environment attributes
                        {
                            Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                            Dms.Provider.WriteError(@"Cannot apply the attributed to:" + dwgFilePath);
                        }

                        //hack: checkin of backuped file immediately line as soon as reference maintained. ojne can revert to old version.
                        if (!Dms.Provider.Document.UnLock(dwgFilePath))
                        {
                            // The sheet DWG is unlocked last, after its references and attributes
                            // are set; a failure only logs an error.
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, Path.GetFileName(filePath).ToLower()), true);
                        }
                    }
                    else
                    {
                        //not a PW folder - Publish the dwg file last along and add references to the files so they are available in Workdir

                        bool filePublished;
                        // Folders that aren't DMS-mapped publish the DWG without any references or
                        // attributes.
                        if (_folder.IsProjectShareMapped)
                        {
                            filePublished = _folder.PublishFileToShare(filePath, ref parameters) != null;
                        }
                        else
                        {
                            filePublished = !string.IsNullOrEmpty(_folder.PublishFileToLocal(filePath, ref parameters));
                        }

                        if (!filePublished)
                        {
                            if (parameters.lastFileOperation == FileOperation.Skip)
                                continue;
                            if (parameters.lastFileOperation == FileOperation.Cancel)
                                return PublishResult.PublishLastOperationCancelled;

                            Ump.Provider.WriteError(string.Format(LocalizedStrings.PublishDWGCommand_Execute_Cannot_publish_, filePath), true);
                            _failedToPublish.Add(Path.GetFileName(filePath));
                            continue;
                        }
                    }

                    // Same one-time tracking as in the first pass.
                    if (parameters.lastFileOperation == FileOperation.CreateVersion && !hasTrackedPublishWithVersion)
                    {
                        Application.Instance.TrackFeatureUsage(FeatureTrackingIds.UsingVersionOnPublish);
                        hasTrackedPublishWithVersion = true;
                    }
                }
            }

            // Returns Ok even when some files failed; AllDocumentsPublished reports those failures
            // afterward.
            return PublishResult.Ok;
        }

        private PublishResult AllDocumentsPublished()
        {
            // All failed names are listed in one message box. PublishDwg ignores the returned
            // value.
            if (_failedToPublish.Count > 0)
            {
                Ump.Provider.MsgBox(LocalizedStrings.UnpublishedDocs, _failedToPublish, LocalizedStrings.PublishDWGCommand_Execute_Publish_DWG, MessageBoxButton.OK, MessageBoxImage.Hand);
                return PublishResult.UnpublishedDocs;
            }

            return PublishResult.Ok;
        }

        /// <summary>
        /// Perform all logic for this fucntion
        /// </summary>
        private void PublishDwg()
        {
            // The whole run is wrapped in one logging scope; every early return below leaves
            // through it.
            using (new ScopesLogger())
            {
                if (PublishResult.Ok != CanExecute())
                {
                    return;
                }

                if (PublishResult.Ok != ProjectDocumentExists())
                {
                    return;
                }

                if (PublishResult.Ok != ShowDialog())
                {
                    return;
                }

                if (PublishResult.Ok != HasViewsToExport())
                {
                    return;
                }

                // The temp folder lives for the whole export and publish and is disposed on normal
                // exit and on every early return.
                using (var tempFolder = TemporaryFolder.Create())
                {
                    if (PublishResult.Ok != CanCreateTemporaryFolder(tempFolder))
                    {
                        return;
                    }

                    if (PublishResult.Ok != CheckLongestPathName(tempFolder))
                    {
                        return;
                    }

                    using (var progressDlg = new ProgressDialog(string.Format(LocalizedStrings.DWGPublish_Title)))
                    {

                        if (PublishResult.Ok != ProgressDialog_Start(progressDlg))
                        {
                            return;
                        }

                        // The updater is created after the progress dialog has started and is
                        // disposed before that dialog and the temp folder.
                        // ValidExportedFilesNameLength sets NeedUpdate on it.
                        using (var updater = new ProjectFolderUpdated(Application.Instance.ProjectDocument, _folder)
                        {
                            viewModelGetter = () => Application.Instance.ProjectViewModel
                        })
                        {

                            if (PublishResult.Ok != CanFindFolder(updater.Folder))
                            {
                                return;
                            }

                            // The export must run before the name validation, because the
                            // validation lists the files the export wrote.
                            if (PublishResult.Ok != RevitExportDwg(tempFolder, progressDlg))
                            {
                                return;
                            }

                            if (PublishResult.Ok != ValidExportedFilesNameLength(updater, progressDlg, tempFolder))
                            {
                                return;
                            }

                            if (PublishResult.Ok != PublishFiles(tempFolder, progressDlg))
                            {
                                return;
                            }

                            // Runs only when every step before it returned Ok; its result is not
                            // used.
                            AllDocumentsPublished();
                        }
                    }
                }
            }

            // hack: set RevitAPI main window as Active after export of DWG to prevent issues wtih secondary Revit API windows in IRvUIRevitOrphanState code:
            Win32.SetActiveWindow(Application.MainWindow);
        }
    }
}
