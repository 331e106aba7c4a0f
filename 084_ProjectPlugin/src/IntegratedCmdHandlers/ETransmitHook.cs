/*
 * Attaches to a dialog window by handle, finds seven named child controls and replaces the Click
 * handlers of four buttons with its own, each of which calls the handler it replaced. Once
 * attached, it pre-fills the save and open text boxes from the project folder, item or document
 * accessor, and lays read-only text boxes over them to show a moniker when a path resolves in Dms.
 * Save_Click can point the dialog's output at a temporary folder, runs the original save, then
 * reads the form's private fields through reflection to get the success flag and output directory.
 * For mapped folders it then applies naming and attributes and publishes the output files.
 * AddFileHook attaches the same way to a nested add-file dialog and lets the user pick a Dms
 * document whose local copy is preselected through a FileNameHook.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Forms;
using ProjectPlugin.Cloud;
using ProjectPlugin.Utils;
using ProjectPlugin.Utils.ClassicIntegration;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using SolriLia;
using ProjectItem = PwdiProject.ProjectItem;
using Document = Autodesk.Revit.DB.Document;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// This class aims to overload eTransmit dialog logic
    /// </summary>
    public class ETransmitHook : IHook, IUnhookHandler
    {
        /// <summary>
        /// Child control names passed to CollectChildren; ProcessWindow attaches only when every
        /// name in the list below is found.
        /// </summary>
        private const string AddFileButton = "addFileButton";
        private const string CancelButton = "cancelButton";
        private const string InspectModelButton = "inspectModelButton";
        private const string FileSaveTextBox = "fileSaveTextBox";
        private const string FileOpenTextBox = "fileOpenTextBox";
        private const string FileSaveButton = "fileSaveButton";
        private const string FileOpenButton = "fileOpenButton";
        /// <summary>
        /// Seven names; ProcessWindow compares the collected count with this count, so adding a
        /// name here makes that control required too.
        /// </summary>
        private readonly List<string> _requriedControls = new List<string>
                                                              {
                                                                  AddFileButton, CancelButton, InspectModelButton,
                                                                  FileSaveTextBox, FileOpenTextBox, FileSaveButton,
                                                                  FileOpenButton
                                                              };
        /// <summary>
        /// May be null only for the checks in ProcessWindow; Save_Click, ApplyNamingAndAttributes
        /// and PublishFiles dereference it without a null check.
        /// </summary>
        private readonly ProjectFolder _projectFolder;
        private readonly ProjectItem _projectItem;
        private readonly IDocumentAccessor _documentAccessor;
        /// <summary>
        /// Static, so one value is shared by every instance and can be read through UpdateRequired
        /// after the dialog is gone; the three-argument constructor resets it to false, the
        /// one-argument constructor leaves it unchanged.
        /// </summary>
        private static bool _updateRequired;
        /// <summary>
        /// Set when the handlers are swapped and cleared in Form_FormClosing, so a repeated
        /// ProcessWindow call for an open dialog does not wrap the handlers a second time.
        /// </summary>
        private bool _attached;
        /// <summary>
        /// Created in Save_Click for mapped folders and disposed only in OnUnhook, so the temporary
        /// output folder and its files stay on disk after the save finishes.
        /// </summary>
        private TemporaryFolderCreator _tempFolderKeeper;

        /// <summary>
        /// Handlers returned by OverloadEvent when the replacements were installed; each
        /// replacement calls its stored handler to keep the dialog's own behavior.
        /// </summary>
        private EventHandler _addFileOriginal;
        private EventHandler _cancelOriginal;
        private EventHandler _saveOriginal;
        private EventHandler _browseModelOriginal;
        /// <summary>
        /// Found controls keyed by name, filled by CollectChildren; every later lookup assumes all
        /// seven keys are present.
        /// </summary>
        private Dictionary<string, Control> _children;
        private Form _form;
        /// <summary>
        /// Overlay boxes created lazily on the first non-empty moniker and set back to null on
        /// closing, so a reattached dialog gets fresh overlays.
        /// </summary>
        private TextBox _overloadedfileSaveTextBox;
        private TextBox _overloadedfileOpenTextBox;
        private WinHooks _hook;

        public static bool UpdateRequired { get { return _updateRequired; } }

        /// <summary>
        /// Leaves the item and accessor null, so the open box is not filled or locked, and does not
        /// reset the static update flag.
        /// </summary>
        public ETransmitHook(ProjectFolder pf)
        {
            _projectFolder = pf;
        }

        public ETransmitHook(ProjectFolder pf, ProjectItem item, IDocumentAccessor documentAccessor)
        {
            _projectFolder = pf;
            _projectItem = item;
            _documentAccessor = documentAccessor;
            _updateRequired = false;
        }

        public WinHooks WinHook { get { return _hook; } set { _hook = value; } }

        /// <summary>
        /// Called with candidate window handles; it returns quietly for anything that is not the
        /// expected form, so the hook stays active until the right window appears.
        /// </summary>
        public void ProcessWindow(IntPtr handle)
        {
            if (_attached)
                return;

            // FromHandle gives null for windows not backed by a WinForms control, and the cast
            // gives null for controls that are not forms.
            _form = Control.FromHandle(handle) as Form;
            if (null == _form)
                return;

            _children = new Dictionary<string, Control>();
            _form.CollectChildren(_requriedControls, ref _children);
            // A window missing any of the seven controls is skipped and the hook stays installed
            // for the next window.
            if (_children.Count != _requriedControls.Count)
                return;

            _attached = true;
            // Unhooked before the handlers are swapped, so no later window is processed while this
            // dialog is open.
            WinHook.UnHook();
            _addFileOriginal = _children[AddFileButton].OverloadEvent("Click", AddFileClick);
            _cancelOriginal = _children[CancelButton].OverloadEvent("Click", Cancel_Click);
            // Save_Click is wired to the inspect-model button, not to the file-save button, which
            // is only disabled below.
            _saveOriginal = _children[InspectModelButton].OverloadEvent("Click", Save_Click);
            _browseModelOriginal = _children[FileOpenButton].OverloadEvent("Click", BrowseModel_Click);

            _form.FormClosing += Form_FormClosing;
            _form.FormClosed += Form_FormClosed;

            if (null != _projectFolder)
            {
                // A project folder fixes the destination to its local path, and disabling the
                // browse button keeps the user from picking another.
                _children[FileSaveTextBox].Text = _projectFolder.GetLocalPath(true);
                _children[FileSaveButton].Enabled = false;
            }

            if (null != _projectItem)
            {
                if (null != _documentAccessor)
                {
                    _children[FileOpenTextBox].Text = _documentAccessor.LocalPath;
                }
                else
                {
                    // A Revit server item has no local file here, so its repository id is shown
                    // instead of a local path.
                    _children[FileOpenTextBox].Text = _projectItem.IsRevitServerItem()
                                                          ? _projectItem.Document.RepositoryId
                                                          : _projectItem.GetLocalPath(true);
                }
                ((TextBox)_children[FileOpenTextBox]).ReadOnly = true;
                _children[FileOpenButton].Enabled = false;
            }

            // Three outcomes: a Dms folder shows its moniker in the overlay; otherwise a
            // project-share mapping shows the share path; otherwise the save box is simply made
            // read-only.
            DmsApi.Folder saveFolder = _children[FileSaveTextBox].Text.GetFolderWithConnectionSwitch();
            if(!DmsApi.Folder.IsNullOrNotDms(saveFolder))
                UpdateOverloadedSaveTextBox(saveFolder.Moniker);
            else
            {
                if (null != _projectFolder && _projectFolder.IsProjectShareMapped)
                    UpdateOverloadedSaveTextBox(_projectFolder.MappedRepositoryFolder.RepositoryPath.GetProjectSharePath());
                else
                    ((TextBox) _children[FileSaveTextBox]).ReadOnly = true;
            }
            // An accessor supplies the moniker directly; without one, the open box's text is
            // resolved to a Dms id and the overlay is shown only when that id is non-empty.
            if (null != _documentAccessor)
            {
                UpdateOverloadedOpenTextBox(_documentAccessor.DocumentMoniker);
            }
            else
            {
                string odmaid = _children[FileOpenTextBox].Text.GetOdmaidWithConnectionSwitch();
                if(!string.IsNullOrEmpty(odmaid))
                    UpdateOverloadedOpenTextBox(Dms.Provider.DocumentInfo.GetMoniker(odmaid));
            }
        }

        /// <summary>
        /// FormClosed runs after FormClosing, so the accessor is disposed only once the form is
        /// actually closing and not when a close is cancelled.
        /// </summary>
        private void Form_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (_documentAccessor != null)
                _documentAccessor.Dispose();
        }

        private void Form_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Clearing the flag lets ProcessWindow attach again to a later dialog; the overlays
            // belong to the closing form and are dropped so new ones are built.
            _attached = false;
            _overloadedfileSaveTextBox = null;
            _overloadedfileOpenTextBox = null;
        }

        private void BrowseModel_Click(object sender, EventArgs e)
        {
            // The original browse runs first so the open box holds the newly chosen path; the
            // overlay is then refreshed, or hidden when the path is not a Dms document.
            _browseModelOriginal(sender, e);
            string odmaid = _children[FileOpenTextBox].Text.GetOdmaidWithConnectionSwitch();
            if (!string.IsNullOrEmpty(odmaid))
                UpdateOverloadedOpenTextBox(Dms.Provider.DocumentInfo.GetMoniker(odmaid));
            else
                UpdateOverloadedOpenTextBox(null);
        }

        /// <summary>
        /// A null or empty moniker hides an existing overlay and creates nothing; otherwise the
        /// overlay is built once with the owner's position, size, anchoring and colors so it covers
        /// the owner, and only its text changes on later calls.
        /// </summary>
        private void UpdateOverloadedOpenTextBox(string moniker)
        {
            if (string.IsNullOrEmpty(moniker))
            {
                if (null != _overloadedfileOpenTextBox)
                    _overloadedfileOpenTextBox.Hide();
                return;
            }

            if (null == _overloadedfileOpenTextBox)
            {
                TextBox owner = (TextBox)_children[FileOpenTextBox];

                _overloadedfileOpenTextBox = new TextBox
                {
                    Location = owner.Location,
                    Width = owner.Width,
                    Height = owner.Height,
                    Anchor = owner.Anchor,
                    Dock = owner.Dock,
                    ForeColor = owner.ForeColor,
                    BackColor = System.Drawing.SystemColors.Control,
                    Name = owner.Name + "pw",
                    TextAlign = owner.TextAlign,
                    ReadOnly = true
                };

                // Layout is suspended while the overlay is added; BringToFront makes it draw over
                // the original box, which stays underneath with its path text.
                _children[FileOpenTextBox].Parent.SuspendLayout();
                _children[FileOpenTextBox].Parent.Controls.Add(_overloadedfileOpenTextBox);
                _overloadedfileOpenTextBox.BringToFront();
                _overloadedfileOpenTextBox.Show();
                _children[FileOpenTextBox].Parent.ResumeLayout();
            }

            _overloadedfileOpenTextBox.Text = moniker;
        }

        /// <summary>
        /// Same pattern as UpdateOverloadedOpenTextBox, applied to the save destination box.
        /// </summary>
        private void UpdateOverloadedSaveTextBox(string moniker)
        {
            if (string.IsNullOrEmpty(moniker))
            {
                if(null != _overloadedfileSaveTextBox)
                    _overloadedfileSaveTextBox.Hide();
                return;
            }

            if (null == _overloadedfileSaveTextBox)
            {
                TextBox owner = (TextBox) _children[FileSaveTextBox];

                _overloadedfileSaveTextBox = new TextBox
                                                 {
                                                     Location = owner.Location,
                                                     Width = owner.Width,
                                                     Height = owner.Height,
                                                     Anchor = owner.Anchor,
                                                     Dock = owner.Dock,
                                                     ForeColor = owner.ForeColor,
                                                     BackColor = System.Drawing.SystemColors.Control,
                                                     Name = owner.Name + "pw",
                                                     TextAlign = owner.TextAlign,
                                                     ReadOnly = true
                                                 };

                _children[FileSaveTextBox].Parent.SuspendLayout();
                _children[FileSaveTextBox].Parent.Controls.Add(_overloadedfileSaveTextBox);
                _overloadedfileSaveTextBox.BringToFront();
                _overloadedfileSaveTextBox.Show();
                _children[FileSaveTextBox].Parent.ResumeLayout();
            }

            _overloadedfileSaveTextBox.Text = moniker;
        }

        /// <summary>
        /// Writes false to the form's private success field, the same field Save_Click reads after
        /// the original save; any reflection failure, including a missing field giving a null
        /// FieldInfo, is swallowed.
        /// </summary>
        private void SetDialogResultToFail()
        {
            try
            {

                _form.GetType().GetField("m_succeeded", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(_form,
                                                                                                                 false);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Opens the exported master model only when a naming rule exists, when the item sits in a
        /// Documents folder of the current project that updates drawing attributes on publish, or
        /// when the folder is Pw-mapped; otherwise the path is left unchanged and docAttributes
        /// stays null.
        /// </summary>
        private void ApplyNamingAndAttributes(ref string masterFilePath, out Dictionary<string, string> docAttributes)
        {
            using (new ScopesLogger())
            {
                docAttributes = null;

                if (!string.IsNullOrEmpty(_projectFolder.NamingRule) ||
                    (null != _projectItem &&
                     PwdiProject.FolderRole.Documents == _projectItem.ParentFolder.FolderRole &&
                     _projectItem.ParentFolder.Project.Id == Application.Instance.ProjectDocument.Project.Id &&
                     _projectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish) ||
                    _projectFolder.IsPwMapped)
                {
                    Document doc = null;
                    try
                    {
                        using (new RaiseSkipEventsProcessingFlag())
                            // prevent screen flicking and popup windows on activated
                        using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
                        {
                            // DoNotDetach opens a workshared model without detaching it from its
                            // central model.
                            doc = Application.Instance.UIApp.Application.OpenDocumentFile(
                                Autodesk.Revit.DB.ModelPathUtils.ConvertUserVisiblePathToModelPath(masterFilePath),
                                new Autodesk.Revit.DB.OpenOptions { DetachFromCentralOption = Autodesk.Revit.DB.DetachFromCentralOption.DoNotDetach });
                            if (null == doc)
                            {
                                Ump.Provider.WriteWarning(string.Format(LocalizedStrings.ETransmitHook_CannotReadAttributesWarning, Path.GetFileName(masterFilePath)), true);
                                // Returning here leaves docAttributes null and the path unchanged,
                                // so no naming rule is applied.
                                return;
                            }
                            // Read before UpdateAttributes runs, so both the returned attributes
                            // and the naming rule below see the values as they were before the
                            // update.
                            Dictionary<string, string> dmsAttributes = doc.ProjectInformation.Parameters.GetAttributes(false, true);

                            // Attributes are handed back for publishing only for Pw-mapped
                            // folders; PublishFiles ignores a null dictionary.
                            if (_projectFolder.IsPwMapped)
                                docAttributes = dmsAttributes;

                            if (null != _projectItem &&
                                PwdiProject.FolderRole.Documents == _projectItem.ParentFolder.FolderRole &&
                                _projectItem.ParentFolder.Project.Id == Application.Instance.ProjectDocument.Project.Id &&
                                _projectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish)
                            {
                                // The document is saved only when UpdateAttributes returns true.
                                bool updateRequired = doc.UpdateAttributes(_projectItem, Application.Instance.ProjectDocument, true);
                                string savedDocPath = "";
                                if (updateRequired)
                                {
                                    try
                                    {
                                        // A read-only or never-saved document cannot be saved in
                                        // place, so it is saved as a new temporary file, as
                                        // central when workshared, and copied over the master
                                        // after closing.
                                        if (doc.IsReadOnlyFile || string.IsNullOrEmpty(doc.PathName))
                                        {
                                            // The extension is appended to the temp file name, so
                                            // for a temp file ending in tmpA1.tmp the model is
                                            // saved as tmpA1.tmp.rvt beside it.
                                            savedDocPath = Path.GetTempFileName() + ".rvt";
                                            Autodesk.Revit.DB.ModelPath modelPath = Autodesk.Revit.DB.ModelPathUtils.ConvertUserVisiblePathToModelPath(savedDocPath);
                                            var options = new Autodesk.Revit.DB.SaveAsOptions { OverwriteExistingFile = true };

                                            if (doc.IsWorkshared)
                                                options.SetWorksharingOptions(new Autodesk.Revit.DB.WorksharingSaveAsOptions { SaveAsCentral = true });
                                            doc.SaveAs(modelPath, options);
                                        }
                                        else
                                            doc.Save();
                                    }
                                    catch (Exception ex)
                                    {
                                        // Clearing the path prevents the copy step from running
                                        // after a failed save.
                                        savedDocPath = "";
                                        Dms.Provider.WriteError(ex.Message);
                                        Ump.Provider.WriteWarning(LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document_properties__manual_update_could_be_requried, true);
                                    }
                                }

                                // The document is closed without saving again before the copy
                                // below overwrites the master file on disk.
                                doc.Close(false);

                                if (!string.IsNullOrEmpty(savedDocPath))
                                {
                                    try
                                    {
                                        File.Copy(savedDocPath, masterFilePath, true);
                                        File.Delete(savedDocPath);
                                    }
                                    catch
                                    {
                                        Ump.Provider.WriteWarning(LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document, true);
                                    }
                                }
                            }
                            else
                                doc.Close(false);
                            // Cleared so the outer catch does not close the already closed
                            // document a second time.
                            doc = null;

                            if (!string.IsNullOrEmpty(_projectFolder.NamingRule))
                            {
                                // An empty result keeps the old path and only logs a warning; a
                                // non-empty result replaces the caller's path through the ref
                                // parameter.
                                string newName = _projectFolder.GetNameByRule(masterFilePath, dmsAttributes, true);
                                if (string.IsNullOrEmpty(newName))
                                    Ump.Provider.WriteWarning(string.Format(LocalizedStrings.Extenstions_GetNameByRule_Failed_to_apply_the_naming_rule___0___for___1__, _projectFolder.NamingRule,
                                                                            Path.GetFileName(masterFilePath)), true);
                                else
                                    masterFilePath = newName;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Closes a document that is still open when opening, saving or naming
                        // throws; the message is written to both logs.
                        if (null != doc)
                            doc.Close(false);
                        Ump.Provider.WriteError(ex.Message, true);
                        Dms.Provider.WriteError(ex.Message);
                    }
                }
            }
        }

        /// <summary>
        /// Publishes the master first and returns false, marking the dialog as failed, when that
        /// fails or is cancelled; then publishes the other output files and, for Pw-mapped folders,
        /// rebuilds the master's references. Failures for non-master files are only logged, and the
        /// result is true from then on.
        /// </summary>
        private bool PublishFiles(string masterFilePath, string[] outfiles, Dictionary<string, string> docAttributes)
        {
            using (new ScopesLogger())
            {

                var publishParams = new FileOperationDialogParams(FileOperation.PublishFile, true, true);
                // With one output file the publish dialog is set up for a single file instead of
                // many.
                if (1 == outfiles.Length)
                    publishParams.multipleFiles = false;
                // Stays empty on the project-share path; it is filled only by a Pw publish of the
                // master.
                string pwMasterDocPath = "";

                if (_projectFolder.IsProjectShareMapped)
                {
                    PwdiProjectPresentation.ProjectShare.File projectFile = _projectFolder.PublishFileToShare(masterFilePath, ref publishParams);
                    // Cancel or None on the master is treated as a failure, the same as a null
                    // result.
                    if (null == projectFile || FileOperation.Cancel == publishParams.lastFileOperation || FileOperation.None == publishParams.lastFileOperation)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Publishing_of_e_transmittal_is_failed,
                                          LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK,
                                          MessageBoxImage.Error);
                        SetDialogResultToFail();
                        return false;
                    }
                }
                else
                {
                    string projectFolderPath;
                    pwMasterDocPath = _projectFolder.PublishFile(masterFilePath,
                                                                      out projectFolderPath, ref publishParams, false, null);
                    if (string.IsNullOrEmpty(pwMasterDocPath) ||
                        FileOperation.Cancel == publishParams.lastFileOperation ||
                        FileOperation.None == publishParams.lastFileOperation)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Publishing_of_e_transmittal_is_failed,
                                          LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK,
                                          MessageBoxImage.Error);
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish_to_pw_0, masterFilePath), true);
                        SetDialogResultToFail();
                        return false;
                    }

                    // An attribute write failure is logged without failing the publish.
                    try
                    {
                        if (null != docAttributes)
                            docAttributes.AttributesToDmsDocument(pwMasterDocPath, _projectFolder);
                    }
                    catch
                    {
                        Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                        Dms.Provider.WriteError("Cannot apply the attributed to:" + pwMasterDocPath);
                    }
                }

                // Maps each published Dms path to its local output path; only Pw publishes are
                // added, and these become the master's references.
                Dictionary<string, string> outfilesMappings = new Dictionary<string, string>();
                // Lowercased so the master is skipped regardless of case, for example Tower.RVT
                // matching tower.rvt.
                string masterDocName = Path.GetFileName(masterFilePath).ToLower();

                foreach (string outfileItem in outfiles)
                {
                    if (Path.GetFileName(outfileItem).ToLower().Equals(masterDocName))
                        continue;


                    if (_projectFolder.IsProjectShareMapped)
                    {
                        PwdiProjectPresentation.ProjectShare.File projectFile = _projectFolder.PublishFileToShare(outfileItem, ref publishParams);
                        // publishParams is passed by ref and shared across all files, so the last
                        // operation decides: Cancel skips only this file, None stops the remaining
                        // files.
                        if (FileOperation.Cancel == publishParams.lastFileOperation)
                        {
                            continue;
                        }
                        if (FileOperation.None == publishParams.lastFileOperation)
                        {
                            break;
                        }

                        if (null == projectFile)
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish__, outfileItem), true);
                        }
                        continue;
                    }

                    string projFolderPath;
                    string pwDocPath = _projectFolder.PublishFile(outfileItem, out projFolderPath, ref publishParams, false, null);
                    if (FileOperation.Cancel == publishParams.lastFileOperation)
                    {
                        continue;
                    }
                    if (FileOperation.None == publishParams.lastFileOperation)
                    {
                        break;
                    }

                    // An empty path is logged and left out of the mappings, so no reference is
                    // made to that file.
                    if (string.IsNullOrEmpty(pwDocPath))
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish_to_pw_0, outfileItem), true);
                    }
                    else
                        outfilesMappings.Add(pwDocPath, outfileItem);
                }

                if (_projectFolder.IsPwMapped)
                {
                    // Existing direct references of the master are removed first, so afterwards it
                    // references only the files published in this run.
                    foreach (DmsApi.ReferenceInformation reference in Dms.Provider.References.GetDirectReferences(pwMasterDocPath))
                        Dms.Provider.References.Remove(pwMasterDocPath, reference);

                    // Element ids count up from 1 per added reference, so three mapped files get
                    // ids 1, 2 and 3 in dictionary enumeration order.
                    ulong elementId = 1;
                    foreach (KeyValuePair<string, string> docAssoc in outfilesMappings)
                    {
                        if (!Dms.Provider.References.Add(pwMasterDocPath, new DmsApi.ReferenceInformation()
                                                                              {
                                                                                  ElementID = elementId++,
                                                                                  Odmaid = docAssoc.Key,
                                                                                  Type = DmsApi.ReferenceTypes.StrongReference
                                                                              }))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotAddReferenceError,Path.GetFileName(docAssoc.Value)), true);
                        }
                        // Each referenced document is unlocked after its reference is added, and
                        // the master is unlocked last; failures are logged and do not change the
                        // return value.
                        if (!Dms.Provider.Document.UnLock(docAssoc.Key, true))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, Path.GetFileName(docAssoc.Value)), true);
                        }
                    }
                    if (!Dms.Provider.Document.UnLock(pwMasterDocPath, true))
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError, masterDocName), true);
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Runs the dialog's original save, then finds the exported master in the output folder,
        /// and for mapped folders renames it and publishes the output set; any problem before
        /// publishing marks the dialog failed and shows an error.
        /// </summary>
        private void Save_Click(object sender, EventArgs e)
        {
            using (new ScopesLogger())
            {
                // Kept so the user's destination can be restored once the original handler has
                // read the temporary path.
                string beforeSaveText = _children[FileSaveTextBox].Text;
                DmsApi.Folder saveFolder = _children[FileSaveTextBox].Text.GetFolderWithConnectionSwitch();
                if (_projectFolder.IsPwMapped || _projectFolder.IsProjectShareMapped)
                {
                    // For mapped folders the export goes to a fresh temporary folder instead of
                    // the chosen destination, which is published from there; when creation fails
                    // the user's path is kept.
                    _tempFolderKeeper = new TemporaryFolderCreator();
                    if (!string.IsNullOrEmpty(_tempFolderKeeper.TemporaryPublishFolder))
                        _children[FileSaveTextBox].Text = _tempFolderKeeper.TemporaryPublishFolder;
                }

                // The original save runs with the project document locked through
                // ProjectDocumentLocker.
                using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
                {
                    _saveOriginal(sender, e);
                }

                _children[FileSaveTextBox].Text = beforeSaveText;


                // Stops here only when the private success flag is false and no dialog result has
                // been set.
                if (!(bool)_form.GetType().GetField("m_succeeded", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(_form)
                    &&
                    DialogResult.None == _form.DialogResult)
                    return;

                // The real output folder is read from a private field, because the export folder
                // can differ from the text box path.
                FieldInfo fi = _form.GetType().GetField("m_outputDirectoryWithTimestamp",
                                                        BindingFlags.NonPublic |
                                                        BindingFlags.Instance);
                if (null == fi)
                {
                    SetDialogResultToFail();
                    Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Cannot_obtain_destination_eTransmit_folder, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                             MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                string outputDir = fi.GetValue(_form) as string;
                if (string.IsNullOrEmpty(outputDir) || !Directory.Exists(outputDir))
                {
                    SetDialogResultToFail();
                    Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Cannot_obtain_destination_eTransmit_folder, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                             MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // The master is found by the open box's file name inside the output folder, for
                // example Tower.rvt with output C:\out\set1 gives C:\out\set1\Tower.rvt.
                string masterModelFileName = Path.GetFileName(_children[FileOpenTextBox].Text);
                string masterFilePath = Path.Combine(outputDir, masterModelFileName);

                if (!File.Exists(masterFilePath))
                {
                    SetDialogResultToFail();
                    Ump.Provider.MsgBox(string.Format(LocalizedStrings.CannotFindFileError, masterModelFileName), LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error,
                             MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Unmapped folders need no publishing, so a found master just sets the static
                // update flag.
                if (!_projectFolder.IsPwMapped && !_projectFolder.IsProjectShareMapped)
                {
                    _updateRequired = true;
                    return;
                }

                // Snapshot taken before renaming; the renamed master replaces its old path in this
                // array so PublishFiles can still skip it by name.
                string[] outfiles = Directory.GetFiles(outputDir);
                string oldMasterPath = masterFilePath;
                Dictionary<string, string> docAttributes;

                ApplyNamingAndAttributes(ref masterFilePath, out docAttributes);
                // Compared case-insensitively, so a rule that only changes letter case does not
                // trigger the replacement.
                if (!masterFilePath.ToLower().Equals(oldMasterPath.ToLower()))
                {
                    for (int i = 0; i < outfiles.Length; i++)
                    {
                        if (String.Equals(outfiles[i].ToLower(), oldMasterPath.ToLower()))
                        {
                            outfiles[i] = masterFilePath;
                            break;
                        }
                    }
                }

                // The static flag reports whether the master was published; it is false when the
                // master publish failed.
                _updateRequired = PublishFiles(masterFilePath, outfiles, docAttributes);
            }
        }

        /// <summary>
        /// Forwards to the dialog's original cancel handler when one was captured.
        /// </summary>
        private void Cancel_Click(object sender, EventArgs e)
        {
            if (null != _cancelOriginal)
                _cancelOriginal(sender, e);
        }

        /// <summary>
        /// An AddFileHook is active only while the original handler runs, so it can attach to the
        /// nested add-file dialog that handler opens.
        /// </summary>
        private void AddFileClick(object sender, EventArgs e)
        {
            using (new WinHooks(new AddFileHook()))
            {
                _addFileOriginal(sender, e);
            }
        }

        /// <summary>
        /// Deletes the temporary publish folder, with the copies made for the last mapped save,
        /// once the hook is removed.
        /// </summary>
        public void OnUnhook()
        {
            if (null != _tempFolderKeeper)
            {
                _tempFolderKeeper.Dispose();
                _tempFolderKeeper = null;
            }
        }

        /// <summary>
        /// Makes a uniquely named folder under the user's temp path, using a GUID in N format (32
        /// hex digits without hyphens); on failure the path is null, and Dispose does nothing.
        /// </summary>
        class TemporaryFolderCreator : IDisposable
        {
            private readonly string _temporaryPublishFolder;

            public TemporaryFolderCreator()
            {
                _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                try
                {
                    if (!Directory.Exists(_temporaryPublishFolder))
                        Directory.CreateDirectory(_temporaryPublishFolder);
                }
                catch
                {
                    _temporaryPublishFolder = null;
                }
            }

            public string TemporaryPublishFolder
            {
                get { return _temporaryPublishFolder; }
            }

            public void Dispose()
            {
                if (null == _temporaryPublishFolder)
                    return;
                
                try
                {
                    // Deleted recursively, so every exported file in it goes too; failure is
                    // logged as a warning instead of thrown.
                    Directory.Delete(_temporaryPublishFolder, true);
                }
                catch
                {
                    Dms.Provider.WriteWarning("Cannot remove:" + _temporaryPublishFolder);
                }
            }
        }
    }

    /// <summary>
    /// Attaches to the nested add-file dialog and replaces its add and remove handlers so a Dms
    /// document can be chosen instead of a local file.
    /// </summary>
    public class AddFileHook : IHook
    {
        private const string AddFile = "addFile";
        private const string FileList = "fileList";
        private const string RemoveFile = "removeFile";
        /// <summary>
        /// Control id passed to FileNameHook when preselecting the downloaded file.
        /// </summary>
        private const int FileNameControlId = 1148;

        private readonly List<string> _requriedControls = new List<string>{AddFile, FileList,RemoveFile};

        private EventHandler _addFileOriginal;
        private EventHandler _removeFileOriginal;
        private WinHooks _hook;

        public WinHooks WinHook { get { return _hook; } set { _hook = value; } }

        /// <summary>
        /// Unlike ETransmitHook it has no attached flag, but it unhooks as soon as all three
        /// controls are found, so it attaches only once.
        /// </summary>
        public void ProcessWindow(IntPtr hwnd)
        {
            Form form = Control.FromHandle(hwnd) as System.Windows.Forms.Form;
            if (null == form)
                return;

            var children = new Dictionary<string, Control>();
            form.CollectChildren(_requriedControls, ref children);
            if (children.Count == _requriedControls.Count)
            {
                WinHook.UnHook();
                _addFileOriginal = children[AddFile].OverloadEvent("Click", AddFileClick);
                _removeFileOriginal = children[RemoveFile].OverloadEvent("Click", removeFile_Click);
            }
        }

        /// <summary>
        /// Cancel in the Dms picker ends the click with no file dialog; OK with a local copy runs
        /// the original handler while a FileNameHook preselects that copy; any other result, or a
        /// failed local copy, falls back to the original handler alone.
        /// </summary>
        private void AddFileClick(object sender, EventArgs e)
        {
            bool viewId = true;
            // Filled by SelectDocument through the ref parameter with the chosen document's id.
            string odmaid = null;
            DmsApi.DmsDialogResult result = Dms.Provider.UI.SelectDocument(LocalizedStrings.AddFileHook_AddFileClick_Select_document_to_eTransmit,
                                           null, "", true, false,
                                           ref viewId, ref odmaid);
            if (DmsApi.DmsDialogResult.Cancel == result)
                return;
            if (DmsApi.DmsDialogResult.OK == result)
            {
                string localPath;
                // The Force flag is passed so a local copy is fetched, and localPath receives its
                // location.
                if (Dms.Provider.Document.UpdateLocalCopy(odmaid, DmsApi.UpdateDocumentFlags.Force, out localPath))
                {
                    var hook = new FileNameHook(FileNameControlId, false, true) {FileNameToSelect = localPath};
                    using (new WinHooks(hook))
                    {
                        _addFileOriginal(sender, e);
                    }
                    return;
                }
            }
            _addFileOriginal(sender, e);
        }

        /// <summary>
        /// Forwards to the original remove handler without extra work.
        /// </summary>
        private void removeFile_Click(object sender, EventArgs e)
        {
            _removeFileOriginal(sender, e);
        }
    }
}
