/*
 * Hooks Revit's eTransmit dialog so that its output is sent to a project folder and the document
 * store. A window hook passes each new window to ProcessWindow. When a window holds every required
 * control, the hook detaches, swaps several button Click handlers for wrappers that still call the
 * originals, and prefills the source and destination boxes, covering them with read-only boxes
 * that show monikers. On transmit, Save_Click redirects output into a temporary folder and lets
 * the original handler build the package. It then renames the master file by the folder's naming
 * rule, reads or updates its attributes and publishes every output file. AddFileHook takes over
 * the add-file sub-dialog in the same way, so a document can first be picked from the store.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using ProjectPlugin.Cloud;
using ProjectPlugin.Utils;
using static ProjectPlugin.Utils.ClassicIntegration;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using SolriLia;
using Environment = DmsApi.Environment;
using Form = System.Windows.Forms.Form;
using TextBox = System.Windows.Forms.TextBox;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Attaches to one eTransmit form and keeps the original Click handlers, the collected controls
    /// and any overlay text boxes in fields, so they can be used again by later button clicks on
    /// that same form.
    /// </summary>
    internal class ETransmitHook : IHook, IUnhookHandler, IDisposable
    {
        /// <summary>
        /// Names of the nine controls a window must contain to be taken as the eTransmit dialog;
        /// ProcessWindow compares the count of found controls with the count of this list.
        /// </summary>
        private readonly List<string> _requriedControls = new List<string>
        {
            AddFileButton,
            CancelButton,
            InspectModelButton,
            FileSaveTextBox,
            FileOpenTextBox,
            FileSaveButton,
            FileOpenButton,

            MultipleOutputFoldersChkBox,
            FolderBrowseButton
        };

        /// <summary>
        /// The target folder is needed by Save_Click, ApplyNamingAndAttributes and PublishFiles,
        /// which read it without a null check, so it must be supplied for transmit to work.
        /// </summary>
        private readonly ProjectFolder _projectFolder;
        /// <summary>
        /// When set, the source model is fixed and the source box, the source browse button and the
        /// multiple-output options are locked in ProcessWindow.
        /// </summary>
        private readonly ProjectItem _projectItem;

        /// <summary>
        /// Supplies the source path and moniker when present, and is disposed when the form closes.
        /// </summary>
        private readonly IDocumentAccessor _documentAccessor;

        /// <summary>
        /// Folder-only form: the item and accessor stay null, so the user can still pick the source
        /// model.
        /// </summary>
        public ETransmitHook(ProjectFolder pf)
        {
            _projectFolder = pf;
        }

        /// <summary>
        /// Clears the shared static flag, so a flag left by an earlier transmit does not carry over
        /// to this one.
        /// </summary>
        public ETransmitHook(ProjectFolder pf, ProjectItem item, IDocumentAccessor documentAccessor)
        {
            _projectFolder = pf;
            _projectItem = item;
            _documentAccessor = documentAccessor;
            _updateRequired = false;
        }

        //if desirable (and trueish) attributed were applied to the document, the environment became updated and the document is in r/o state (e.g. published to PW)
        //owner of this class can refresh the attributes view (in the Files or Transmittal list), if the property is set to true
        public static bool UpdateRequired
        {
            get { return _updateRequired; }
        }

        /// <summary>
        /// Must be set before the first matching window arrives, because ProcessWindow calls UnHook
        /// on it.
        /// </summary>
        public WinHooks WinHook { get; set; }

        /// <summary>
        /// Called for each window the hook sees; it takes over the form only once, and only if
        /// every required control is found.
        /// </summary>
        public void ProcessWindow(IntPtr handle)
        {
            // Once attached, later windows are ignored until Form_FormClosing resets the flag.
            if (_attached) return;

            // Windows that are not managed WinForms forms give null here and are skipped.
            _form = Control.FromHandle(handle) as Form;
            if (_form == null) return;

            _children = new Dictionary<string, Control>();
            _form.CollectChildren(_requriedControls, ref _children);

            // A partial match means some other window, so nothing is changed and the hook stays
            // active for later windows.
            if (_children.Count != _requriedControls.Count)
                return;

            _attached = true;

            // The hook is removed before any handler is replaced, so windows opened by the dialog
            // later are not processed by this instance.
            WinHook.UnHook();

            // OverloadEvent returns the original handler; each wrapper calls it, so the dialog's
            // own behaviour still runs inside the added steps.
            _addFileOriginal = _children[AddFileButton].OverloadEvent("Click", AddFileClick);
            _cancelOriginal = _children[CancelButton].OverloadEvent("Click", Cancel_Click);

            _saveOriginal = _children[InspectModelButton].OverloadEvent("Click", Save_Click);
            _browseModelOriginal = _children[FileOpenButton].OverloadEvent("Click", BrowseModel_Click);

            _form.FormClosing += Form_FormClosing;
            _form.FormClosed += Form_FormClosed;

            // The destination is forced to the project folder's local path, and the destination
            // browse button is disabled so it cannot be changed.
            if (_projectFolder != null)
            {
                _children[FileSaveTextBox].Text = _projectFolder.GetLocalPath();
                _children[FileSaveButton].Enabled = false;
            }

            // With a fixed item, the source box shows the accessor's local path when there is one.
            // Otherwise a Revit Server item shows its repository id and any other item shows its
            // local path.
            if (_projectItem != null)
            {
                if (_documentAccessor != null)
                {
                    _children[FileOpenTextBox].Text = _documentAccessor.LocalPath;
                }
                else
                {
                    // Revit Server items have no local file, so the repository id is put in the
                    // box instead.
                    _children[FileOpenTextBox].Text = _projectItem.IsRevitServerItem() ? _projectItem.Document.RepositoryId : _projectItem.GetLocalPath();
                }
            {
                ((System.Windows.Forms.TextBox)_children[FileOpenTextBox]).ReadOnly = true;
                _children[FileOpenButton].Enabled = false;
            }
                // Multiple output folders are turned off and locked, so the package goes to one
                // folder that Save_Click can read back.
                System.Windows.Forms.CheckBox multipleCh = _children[MultipleOutputFoldersChkBox] as System.Windows.Forms.CheckBox;
                if (multipleCh != null){
                    multipleCh.Checked = false;
                    multipleCh.Enabled = false;
                }
                if (_children[FolderBrowseButton] != null)
                    _children[FolderBrowseButton].Enabled = false;
            }
            // If the destination text resolves to a document-store folder, its moniker is shown
            // over the box. A mapped share shows its share path instead, and in any other case the
            // box is made read-only.
            var dmsFolder = _children[FileSaveTextBox].Text.GetFolderWithConnectionSwitch();
            if (!DmsApi.Folder.IsNullOrNotDms(dmsFolder))
            {
                UpdateOverloadedSaveTextBox(dmsFolder.Moniker);
            }
            else if (_projectFolder != null && _projectFolder.IsProjectShareMapped)
            {
                UpdateOverloadedSaveTextBox(_projectFolder.MappedRepositoryFolder.RepositoryPath.GetProjectSharePath());
            }
            else
            {
                ((TextBox)_children[FileSaveTextBox]).ReadOnly = true;
            }

            // An accessor's moniker takes precedence and ends the method, so the odma id lookup
            // below runs only without an accessor.
            if (_documentAccessor != null)
            {
                UpdateOverloadedOpenTextBox(_documentAccessor.DocumentMoniker);
                return;
            }

            // An empty odma id means the source is not a store document, and no overlay is
            // created.
            var odmaId = _children[FileOpenTextBox].Text.GetOdmaidWithConnectionSwitch();
            if (!string.IsNullOrEmpty(odmaId))
            {
                UpdateOverloadedOpenTextBox(Dms.Provider.DocumentInfo.GetMoniker(odmaId));
            }
        }

        /// <summary>
        /// Disposes the accessor only after the form is closed, because the source box and the
        /// overlay still use its path until then.
        /// </summary>
        private void Form_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (_documentAccessor != null)
                _documentAccessor.Dispose();
        }

        /// <summary>
        /// Resets attachment and drops the overlay references, so a later ProcessWindow call
        /// attaches afresh instead of reusing boxes from a closed form.
        /// </summary>
        private void Form_FormClosing(object sender, FormClosingEventArgs e)
        {
            _attached = false;
            _overloadedfileSaveTextBox = null;
            _overloadedfileOpenTextBox = null;
        }

        /// <summary>
        /// Lets the original browse dialog change the source box first, then shows that choice's
        /// moniker, or hides the overlay if the new file is not a store document.
        /// </summary>
        private void BrowseModel_Click(object sender, EventArgs e)
        {
            _browseModelOriginal.Invoke(sender, e);
            var odmaId = _children[FileOpenTextBox].Text.GetOdmaidWithConnectionSwitch();
            if (!string.IsNullOrEmpty(odmaId))
            {
                UpdateOverloadedOpenTextBox(Dms.Provider.DocumentInfo.GetMoniker(odmaId));
                return;
            }
            UpdateOverloadedOpenTextBox(null);
        }

        /// <summary>
        /// Keeps one overlay per form: it is created on the first non-empty moniker and after that
        /// only has its text changed. An empty or null moniker hides an existing overlay and never
        /// creates one.
        /// </summary>
        private void UpdateOverloadedOpenTextBox(string moniker)
        {
            //do not display text box in some cases
            if (string.IsNullOrEmpty(moniker))
            {
                if (_overloadedfileOpenTextBox != null)
                {
                    _overloadedfileOpenTextBox.Hide();
                }
            }
            else
            {
                if (_overloadedfileOpenTextBox == null)
                {
                    // The overlay copies the source box's position, size, anchoring and docking,
                    // so it covers the box exactly and moves with it on resize.
                    var sourceTextBox = (TextBox)_children[FileOpenTextBox];
                    _overloadedfileOpenTextBox = new TextBox
                    {
                        Location = sourceTextBox.Location,
                        Width = sourceTextBox.Width,
                        Height = sourceTextBox.Height,
                        Anchor = sourceTextBox.Anchor,
                        Dock = sourceTextBox.Dock,
                        ForeColor = sourceTextBox.ForeColor,
                        BackColor = System.Drawing.SystemColors.Control,
                        Name = sourceTextBox.Name + "pw",
                        TextAlign = sourceTextBox.TextAlign,
                        ReadOnly = true
                    };
                    // Layout is suspended while the box is added, and BringToFront puts it above
                    // the original, which stays underneath with its real path for the dialog's own
                    // code.
                    _children[FileOpenTextBox].Parent.SuspendLayout();
                    _children[FileOpenTextBox].Parent.Controls.Add(_overloadedfileOpenTextBox);
                    _overloadedfileOpenTextBox.BringToFront();
                    _overloadedfileOpenTextBox.Show();
                    _children[FileOpenTextBox].Parent.ResumeLayout();
                }
                _overloadedfileOpenTextBox.Text = moniker;
            }
        }

        /// <summary>
        /// Same overlay logic as UpdateOverloadedOpenTextBox, applied to the destination box.
        /// </summary>
        private void UpdateOverloadedSaveTextBox(string moniker)
        {
            //do not display text box in some cases
            if (string.IsNullOrEmpty(moniker))
            {
                if (_overloadedfileSaveTextBox != null)
                {
                    _overloadedfileSaveTextBox.Hide();
                }
            }
            else
            {
                if (_overloadedfileSaveTextBox == null)
                {
                    var sourceTextBox = (TextBox)_children[FileSaveTextBox];
                    _overloadedfileSaveTextBox = new TextBox
                    {
                        Location = sourceTextBox.Location,
                        Width = sourceTextBox.Width,
                        Height = sourceTextBox.Height,
                        Anchor = sourceTextBox.Anchor,
                        Dock = sourceTextBox.Dock,
                        ForeColor = sourceTextBox.ForeColor,
                        BackColor = System.Drawing.SystemColors.Control,
                        Name = sourceTextBox.Name + "pw",
                        TextAlign = sourceTextBox.TextAlign,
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
        }

        /// <summary>
        /// Runs the original transmit with output redirected to a temporary folder, restores the
        /// box, then checks the form's private fields for success and the output folder before
        /// publishing.
        /// </summary>
        private void Save_Click(object sender, EventArgs e)
        {
            using (new ScopesLogger())
            {
                string orgOutputDirectory = _children[FileSaveTextBox].Text;
                var folder = orgOutputDirectory.GetFolderWithConnectionSwitch();
                // For mapped folders the package is first written to a temporary folder, and
                // publishing copies it to the real destination. The folder is kept in a field, so
                // Dispose can remove it later.
                if (_projectFolder.IsPwMapped || _projectFolder.IsProjectShareMapped || _projectFolder.IsLocallyMapped)
                {
                    _tempFolder = TemporaryFolder.Create();
                    if (_tempFolder != null)
                    {
                        _children[FileSaveTextBox].Text = _tempFolder.Path;
                    }
                }
                // The original handler runs with the project document locked, and the lock is
                // released as soon as it returns.
                using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
                {
                    _saveOriginal.Invoke(sender, e);
                }
                // The user's destination text is restored whether or not the temporary folder was
                // used.
                _children[FileSaveTextBox].Text = orgOutputDirectory;

                // Reads the dialog's private success flag by reflection, or accepts any
                // DialogResult other than None, as a sign that the package was written.
                if ((bool)_form.GetType().GetField("m_succeeded", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(_form) || _form.DialogResult != DialogResult.None)
                {
                        var path = _form.GetType().GetField("m_outputDirectoryWithTimestamp", BindingFlags.Instance | BindingFlags.NonPublic);
                        // This check is on whether the private field exists, not on its value; a
                        // missing field fails the dialog and reports the error.
                        if (null == path)
                        {
                            SetDialogResultToFail();
                            Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Cannot_obtain_destination_eTransmit_folder, LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                        string outputDir = path.GetValue(_form) as string;

                        // The timestamped folder the dialog actually wrote to; an empty value or a
                        // folder that does not exist counts as failure.
                        if (!string.IsNullOrEmpty(outputDir) && Directory.Exists(outputDir))
                        {
                            //where the Master file is
                            string fileName = Path.GetFileName(_children[FileOpenTextBox].Text);
                            // The master file is expected in the output folder under the source
                            // file's name. For example, a source of C:\Models\A.rvt and an output
                            // folder of C:\Tmp\out give C:\Tmp\out\A.rvt.
                            string masterFilePath = Path.Combine(outputDir, fileName);
                            if (File.Exists(masterFilePath))
                            {
                                ProgressDialog showDialog = new ProgressDialog(LocalizedStrings.eTransmitPublish_Title);
                                showDialog.Start();
                                showDialog.InitStage(LocalizedStrings.eTransmitPublish_Stage1, ProgressBarStyle.Marquee, 0, false);

                                //all the files where ETransmit created - document and it's references
                                string[] outfiles = Directory.GetFiles(outputDir);
                                // The path from before renaming is kept to find and replace the
                                // matching entry in outfiles.
                                string original = masterFilePath;
                                Dictionary<string, string> docAttributes;
                                // May replace masterFilePath with the name given by the naming
                                // rule, and fills docAttributes only for PW-mapped folders.
                                ApplyNamingAndAttributes(ref masterFilePath, out docAttributes); //CSDEV-5

                                //Naming rule may change the name of the document file
                                if (!masterFilePath.ToLower().Equals(original.ToLower()))
                                {
                                    //the list outfiles contains the name of the unclassied file
                                    for (int i = 0; i < outfiles.Length; i++)
                                        if (string.Equals(outfiles[i].ToLower(), original.ToLower()))
                                        {
                                            // The old master entry is replaced with the renamed
                                            // path, so PublishFiles can recognise the master by
                                            // file name and skip it in the reference loop. The
                                            // comparison uses ToLower, so paths differing only in
                                            // case match.
                                            outfiles[i] = masterFilePath;
                                            break;
                                        }
                                }
                                // The shared flag records whether publishing succeeded, so the
                                // owner can refresh attribute views.
                                _updateRequired = PublishFiles(masterFilePath, outfiles, docAttributes, showDialog);
                                showDialog.Stop();
                            }
                            else
                            {
                                // Without the master file nothing is published, and the dialog is
                                // marked failed so it does not report success.
                                SetDialogResultToFail();
                                Ump.Provider.MsgBox(string.Format(LocalizedStrings.CannotFindFileError, fileName),
                                    LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK,
                                    MessageBoxImage.Error);
                                return;
                            }
                        }
                        else
                        {
                            SetDialogResultToFail();
                            Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Cannot_obtain_destination_eTransmit_folder,
                                LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK,
                                MessageBoxImage.Error);
                            return;
                        }
                }
            }
        }

        /// <summary>
        /// Clears the dialog's private success flag by reflection. Any error, including a missing
        /// field, is swallowed, so marking a failure never throws.
        /// </summary>
        private void SetDialogResultToFail()
        {
            //The AutodeakDialog class has a separated field (bool m_succeeded) which has the same value as DialogResult property
            //if user attempts to close the dialog with the X button then m_succeeded stays true, that's why we're accessing it explicitly
            try
            {
                _form.GetType().GetField("m_succeeded", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(_form, false);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Opens the master file in Revit when a naming rule exists, attributes must be updated on
        /// publish, or the folder is PW-mapped. It reads project information attributes, saves any
        /// updated values back into the file, and returns the renamed path.
        /// </summary>
        private void ApplyNamingAndAttributes(ref string masterFilePath, out Dictionary<string, string> docAttributes)
        {
            //CSDEV-5
            using (new ScopesLogger())
            {
                docAttributes = null;
                // The attribute update applies only to an item in a Cw folder of the currently
                // open project whose project asks for attributes to be updated on publish; the
                // same test is repeated after the file is opened.
                if (!string.IsNullOrEmpty(_projectFolder.NamingRule) ||
                    (_projectItem != null && _projectItem.ParentFolder.FolderRole == FolderRole.Cw &&
                     _projectItem.ParentFolder.Project.Id == Application.Instance.ProjectDocument.Project.Id &&
                      _projectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish)
                    || _projectFolder.IsPwMapped)
                {
                    // Kept outside the try, so the catch can close a document that is still open
                    // after an exception.
                    Autodesk.Revit.DB.Document doc = null;
                    try
                    {
                        // Event processing is suppressed and the project document is locked while
                        // the file is opened, so this internal open does not trigger the plugin's
                        // own document handling.
                        using (new RaiseSkipEventsProcessingFlag())
                        using (new ProjectDocumentLocker(Application.Instance.ProjectDocManager))
                        {
                            // DoNotDetach keeps a workshared model linked to its central; the path
                            // is a user-visible path converted to a ModelPath.
                            doc = Application.Instance.UIApp.Application.OpenDocumentFile(ModelPathUtils.ConvertUserVisiblePathToModelPath(masterFilePath),
                                new OpenOptions() { DetachFromCentralOption = DetachFromCentralOption.DoNotDetach });


                            // If the file cannot be opened, a warning is written and the method
                            // returns with masterFilePath unchanged and docAttributes null.
                            if (doc == null)
                            {
                                Ump.Provider.WriteWarning(string.Format(LocalizedStrings.ETransmitHook_CannotReadAttributesWarning,
                                                                        Path.GetFileName(masterFilePath)));
                                return;
                            }

                            //CSDEV-5
                            var attributes = doc.ProjectInformation.Parameters.GetAttributes(onlyWithValues: true);

                            // Only PW-mapped folders return the attributes to the caller;
                            // PublishFiles later writes them back to the stored document.
                            if (_projectFolder.IsPwMapped)
                            {
                                docAttributes = attributes;
                            }

                            // Only when attributes were changed and need saving is the document
                            // written.
                            if (_projectItem != null && _projectItem.ParentFolder.FolderRole == FolderRole.Cw && _projectItem.ParentFolder.Project.Id == Application.Instance.ProjectDocument.Project.Id &&
                                _projectItem.ParentFolder.Project.UpdateDrawingAttributesOnPublish)
                            {
                                //we need to update document properites
                                var needSave = doc.UpdateAttributes(_projectItem, Application.Instance.ProjectDocument);
                                // Non-empty only after a successful save to a temporary file,
                                // which must then be copied over the master.
                                string tempFile = "";
                                if (needSave)
                                {
                                    try
                                    {
                                        // A read-only file or one without a path cannot be saved
                                        // in place, so it is saved to a new temporary .rvt
                                        // instead.
                                        if (doc.IsReadOnlyFile || string.IsNullOrEmpty(doc.PathName))
                                        {
                                            tempFile = Path.GetTempFileName() + ".rvt";
                                            ModelPath modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(tempFile);
                                            SaveAsOptions opts = new SaveAsOptions();
                                            opts.OverwriteExistingFile = true;
                                            // A workshared model has to be saved as a central for
                                            // the save to succeed.
                                            if (doc.IsWorkshared)
                                            {
                                                opts.SetWorksharingOptions(new WorksharingSaveAsOptions() { SaveAsCentral = true });
                                            }

                                            // OverwriteExistingFile lets the save replace the
                                            // empty file that GetTempFileName creates.
                                            doc.SaveAs(modelPath, opts);
                                        }
                                        else
                                        {
                                            doc.Save();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // After a failed save the temporary file is not used, so
                                        // the master stays as eTransmit wrote it, and the user is
                                        // warned.
                                        tempFile = "";
                                        ((DmsApi.Interfaces.ILogger)Dms.Provider).WriteError(ex.Message);
                                        Ump.Provider.WriteWarning(
                                            LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document_properties__manual_update_could_be_requried);
                                    }
                                }

                                // The document must be closed without saving before its file is
                                // overwritten.
                                doc.Close(false);
                                if (!string.IsNullOrEmpty(tempFile))
                                    try
                                    {
                                        // The saved temporary copy replaces the master; if the
                                        // copy or delete fails, only a warning is written.
                                        File.Copy(tempFile, masterFilePath, true);
                                        File.Delete(tempFile);
                                    }
                                    catch
                                    {
                                        Ump.Provider.WriteWarning(
                                            LocalizedStrings.ETransmitHook_Save_Click_Failed_to_update_document);
                                    }
                            }
                            else
                            {
                                doc.Close(false);
                            }
                            // Cleared so the catch below does not close an already closed
                            // document.
                            doc = null;
                            // The naming rule is applied with the attributes read before any
                            // update; the returned path may differ from the input and replaces it
                            // for the caller.
                            masterFilePath = _projectFolder.GetFilePathByRule(masterFilePath, attributes);
                        }
                        return;
                    }
                    catch (Exception ex)
                    {
                        // On any error, an open document is closed and the error is logged;
                        // masterFilePath keeps its old value.
                        if(doc!=null)doc.Close(false);
                        Ump.Provider.WriteError(ex.Message);
                        ((DmsApi.Interfaces.ILogger)Dms.Provider).WriteError(ex.Message);
                    }
                }
            }
        }

        //this method is somewhat recursive - when the publish is completed we run the EnvCreateDocument 
        //    which opens our document with the similar "item.publish.xxx" state of environment
        //EnvCreateDocument may display a wizard interface with the "setup" page to adjust some environment attributes 
        //Now we should apply the PdiExtensionState again, 
        //    because we don't want to have some "item.pulish.yyy" attributes in the resulting file
        //ProjectWorkArea.ItemPublished annod ItemDisposition.Publish cannot prevent publishing of environment attributes
        private bool PublishFiles(string masterFilePath, string[] outfiles, Dictionary<string, string> docAttributes, ProgressDialog showDialog)
        {
            // Publishes the master first, then every other output file, and for PW-mapped folders
            // rebuilds the master's references to the other files and checks all of them in.
            // Returns false only when the master fails.
            using (new ScopesLogger())
            {
                FileOperationDialogParams opDialogParams = new FileOperationDialogParams(FileOperation.EditCopy, true,
                    true);
                // A single output file turns off the multiple-file mode of the file operation
                // dialog.
                if (outfiles.Length == 1)
                {
                    opDialogParams.multipleFiles = false;
                }
                // Stays empty for share and local folders; it is only used in the PW-mapped
                // reference step below.
                string masterWorkingFile = "";
                // Publsh the Master
                showDialog.InitStage(LocalizedStrings.eTransmitPublish_Stage2,
                    ProgressBarStyle.Marquee, 0, false);

                // For share and local folders the master is copied, and success is taken from the
                // return value. Skip or Cancel in the file operation dialog also counts as failure
                // here.
                if (_projectFolder.IsProjectShareMapped || _projectFolder.IsLocallyMapped)
                {
                    bool success = false;
                    if (_projectFolder.IsProjectShareMapped)
                    {
                        success = _projectFolder.PublishFileToShare(masterFilePath, ref opDialogParams) != null;
                    }
                    else
                    {
                        success = !string.IsNullOrEmpty(_projectFolder.PublishFileToLocal(masterFilePath, ref opDialogParams));
                    }

                    if (!success || (FileOperation.Skip == opDialogParams.lastFileOperation ||
                                     opDialogParams.lastFileOperation == FileOperation.Cancel))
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
                    // publish the Master
                    string tempName = null;
                    // For other folders the returned string identifies the stored document; it is
                    // used later as the reference source and for check-in.
                    masterWorkingFile = _projectFolder.PublishFile(masterFilePath, out tempName, ref opDialogParams, false);
                    if (string.IsNullOrEmpty(masterWorkingFile) ||
                        (FileOperation.Skip == opDialogParams.lastFileOperation ||
                         opDialogParams.lastFileOperation == FileOperation.Cancel))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ETransmitHook_Save_Click_Publishing_of_e_transmittal_is_failed,
                            LocalizedStrings.ETransmitItemCommand_Execute_eTransmit_Error, MessageBoxButton.OK,
                            MessageBoxImage.Error);
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish_to_pw_0, masterFilePath));
                        SetDialogResultToFail();

                        return false;
                    }

                    try
                    {
                        // Restores the attributes read from the master, since the publish step may
                        // prompt for them. A failure is logged and does not stop publishing.
                        if (docAttributes != null)
                        {
                            //STATE ITEM.PDI.BIS
                            //NOTE:
                            //Publishing the master file causes the dialog with the master's attributess and forces to enter them
                            //We store those values in the docAttribues and restore ones manually
                            docAttributes.AttributesToDmsDocument(masterWorkingFile, _projectFolder);
                        }
                    }
                    catch
                    {
                        Ump.Provider.WriteError(LocalizedStrings.RevitUtils_AttributesToDmsDocument_Failed_to_update_environment_attributes, true);
                        ((DmsApi.Interfaces.ILogger)Dms.Provider).WriteError("Cannot apply the attributed to:" + masterWorkingFile);
                    }
                }

                // Maps each published reference's stored-document id to its local file, for the
                // reference and check-in step. Add throws if two files return the same id.
                Dictionary<string, string> refMap = new Dictionary<string, string>();
                // The master is recognised by file name alone, in lower case, so any output file
                // with that name is not published a second time.
                string masterName = Path.GetFileName(masterFilePath).ToLower();
                // publsih the files and their refrences
                showDialog.Value = 0;
                // The progress bar counts every output file, the master included. For example,
                // four files show 1 of 4 through 4 of 4.
                showDialog.InitStage(string.Format(LocalizedStrings.eTransmitPublish_Stage3, showDialog.Value, outfiles.Length),
                    ProgressBarStyle.Blocks, outfiles.Length, false);

                // Needed only as an out argument of PublishFile; its value is not read.
                string refTempName = null;
                foreach (string file in outfiles)
                {
                    showDialog.Value++;
                    showDialog.Status = string.Format(LocalizedStrings.eTransmitPublish_Stage3, showDialog.Value, outfiles.Length);

                    if (!Path.GetFileName(file).ToLower().Equals(masterName))
                    {
                        if (_projectFolder.IsProjectShareMapped || _projectFolder.IsLocallyMapped)
                        {
                            bool success = false;
                            if (_projectFolder.IsProjectShareMapped)
                            {
                                success = _projectFolder.PublishFileToShare(file, ref opDialogParams) != null;
                            }
                            else
                            {
                                success = !string.IsNullOrEmpty(_projectFolder.PublishFileToLocal(file, ref opDialogParams));
                            }

                            // Skip on a file moves on silently. Cancel stops the loop, but the
                            // method still returns true, because the master was already published.
                            if (FileOperation.Skip != opDialogParams.lastFileOperation)
                            {
                                if (opDialogParams.lastFileOperation == FileOperation.Cancel) break;
                                if (!success)
                                {
                                    Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish__, file), true);
                                }
                            }
                        }
                        else
                        {
                            string workingFile = _projectFolder.PublishFile(file, out refTempName, ref opDialogParams, false);
                            if (FileOperation.Skip != opDialogParams.lastFileOperation)
                            {
                                if (opDialogParams.lastFileOperation == FileOperation.Cancel) break;

                                if (string.IsNullOrEmpty(workingFile))
                                {
                                    Ump.Provider.WriteError(string.Format(LocalizedStrings.ETransmitHook_Save_Click_Cannot_publish_to_pw_0, file), true);
                                }
                                else
                                {
                                    // Only references that published are recorded, so failed files
                                    // get no reference and no check-in.
                                    refMap.Add(workingFile, file);
                                }
                            }
                        }
                    }
                }
                // Only PW-mapped folders get reference links and check-in; share and local
                // publishing ends after the copies.
                if (_projectFolder.IsPwMapped)
                {
                    // One progress step per reference plus one for the master. For example, three
                    // references give 1 of 4 through 4 of 4.
                    int progress = refMap.Count + 1;
                    showDialog.Value = 0;
                    showDialog.InitStage(string.Format(LocalizedStrings.eTransmitPublish_Stage4, 0, progress),
                        ProgressBarStyle.Blocks, progress, false);
                    //Removing direct references from master
                    foreach (DmsApi.ReferenceInformation refInfo in Dms.Provider.References.GetDirectReferences(masterWorkingFile))
                    {
                        // The master's existing direct references are removed first, so it ends
                        // with only the references to the files just published.
                        Dms.Provider.References.Remove(masterWorkingFile, refInfo);
                    }
                    // Element ids start at 1 and increase per reference, so three references get
                    // ids 1, 2 and 3.
                    ulong id = 1;
                    foreach (KeyValuePair<string, string> kvp in refMap)
                    {
                        showDialog.Value++;
                        showDialog.Status = string.Format(LocalizedStrings.eTransmitPublish_Stage4, showDialog.Value, progress);

                        // Create AttachRef referance from master to this ref file.
                        if (!Dms.Provider.References.Add(masterWorkingFile, new DmsApi.ReferenceInformation()
                        {
                            ElementID = id++,
                            Odmaid = kvp.Key,
                            Type = DmsApi.ReferenceTypes.Drawing
                        }))
                        {
                            // A failed reference or check-in is logged per file and does not stop
                            // the loop.
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotAddReferenceError,
                                Path.GetFileName(kvp.Value)), true);
                        }
                        // Check In the reference file.
                        if (!Dms.Provider.Document.UnLock(kvp.Key, true))
                        {
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError,
                                Path.GetFileName(kvp.Value)), true);
                        }
                    }
                    // The master is checked in last, after all its references have been added.
                    showDialog.Value++;
                    showDialog.Status = string.Format(LocalizedStrings.eTransmitPublish_Stage4, showDialog.Value, progress);
                    // Check In the Master file.
                    if (!Dms.Provider.Document.UnLock(masterWorkingFile, true))
                    {
                        Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotCheckInFileError,
                            Path.GetFileName(masterName)), true);
                    }
                }
                // True whenever the master was published, even if some references failed, were
                // skipped or were cancelled.
                return true;
            }
        }

        /// <summary>
        /// Just calls the original handler, which sets the dialog's result, so cancelling behaves
        /// as before.
        /// </summary>
        private void Cancel_Click(object sender, EventArgs e)
        {
            //set the correct DialogResult
            if (_cancelOriginal != null)
                _cancelOriginal.Invoke(sender, e);
        }

        /// <summary>
        ///     Update the list of files to publish
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AddFileClick(object sender, EventArgs e)
        {
            // While the original add-file dialog is open, an AddFileHook is installed to take over
            // that sub-dialog; the hook is removed when the handler returns.
            using (new WinHooks(new AddFileHook()))
            {
                _addFileOriginal.Invoke(sender, e);
            }
        }

        /// <summary>
        /// Unhooking releases the temporary folder through Dispose.
        /// </summary>
        public void OnUnhook()
        {
            Dispose();
        }

        #region IDisposable Members

        /// <summary>
        /// Deletes only the temporary output folder; the accessor is disposed separately when the
        /// form closes.
        /// </summary>
        public void Dispose()
        {
            if (_tempFolder != null)
            {
                _tempFolder.Dispose();
                _tempFolder = null;
            }
        }
        #endregion
        /// <summary>
        /// Created by Save_Click for mapped folders and kept until Dispose, so the files stay
        /// available until publishing is done.
        /// </summary>
        private TemporaryFolder _tempFolder;
        /// <summary>
        /// Static, so the value is shared by all instances and read through UpdateRequired after
        /// the dialog closes.
        /// </summary>
        private static bool _updateRequired;
        /// <summary>
        /// Control names as the dialog defines them; CollectChildren matches these strings, so they
        /// must match exactly.
        /// </summary>
        private const string AddFileButton = "addFileButton";
        private const string CancelButton = "cancelButton";
        private const string InspectModelButton = "inspectModelButton";
        private const string FileSaveTextBox = "fileSaveTextBox";
        private const string FileOpenTextBox = "fileOpenTextBox";
        private const string FileSaveButton = "fileSaveButton";
        private const string FileOpenButton = "fileOpenButton";
        private const string MultipleOutputFoldersChkBox = "MultipleOutputFoldersCheckbox";
        private const string FolderBrowseButton = "folderOpenButton";

        /// <summary>
        /// True from a successful take-over until the form starts closing.
        /// </summary>
        private bool _attached;
        /// <summary>
        /// Original handlers returned by OverloadEvent; each wrapper calls its own, so they must be
        /// set before any wrapped button is clicked.
        /// </summary>
        private EventHandler _addFileOriginal;
        private EventHandler _cancelOriginal;
        private EventHandler _saveOriginal;
        private EventHandler _browseModelOriginal;

        /// <summary>
        /// Found controls by name; it holds every required name once attachment succeeds, so
        /// lookups do not fail.
        /// </summary>
        private Dictionary<string, Control> _children;
        private Form _form;

        /// <summary>
        /// Overlays placed on top of the original boxes; null until the first non-empty moniker and
        /// reset when the form closes.
        /// </summary>
        private TextBox _overloadedfileSaveTextBox;
        private TextBox _overloadedfileOpenTextBox;
    }

    /// <summary>
    /// Takes over the add-file sub-dialog, so a document picked from the store is downloaded and
    /// preselected in the system file dialog.
    /// </summary>
    internal class AddFileHook : IHook
    {
        private const string AddFile = "addFile";
        private const string FileList = "fileList";
        private const string RemoveFile = "removeFile";
        /// <summary>
        /// All three controls must be found before the sub-dialog is changed.
        /// </summary>
        private readonly List<string> _requriedControls = new List<string> { AddFile, FileList, RemoveFile };
        private EventHandler _addFileOriginal;

        /// <summary>Controls of the system file dialog that the hook fills.</summary>
        private enum Controls { fileNameEditControl = 1148 }

        private EventHandler _removeFileOriginal;

        public WinHooks WinHook { get; set; }

        /// <summary>
        /// Matches the window the same way as ETransmitHook: only a form holding all three named
        /// controls is taken over.
        /// </summary>
        public void ProcessWindow(IntPtr hwnd)
        {
            Form form = Control.FromHandle(hwnd) as Form;
            if (form == null)
                return;

            Dictionary<string, Control> children = new Dictionary<string, Control>();
            form.CollectChildren(_requriedControls, ref children);

            if (children.Count == _requriedControls.Count)
            {
                // After the first match the hook removes itself, so later windows are not
                // processed.
                WinHook.UnHook();
                // The remove handler is replaced only to forward to the original, so removing a
                // file is unchanged.
                _addFileOriginal = children[AddFile].OverloadEvent("Click", AddFileClick);
                _removeFileOriginal = children[RemoveFile].OverloadEvent("Click", removeFile_Click);
            }
        }

        /// <summary>
        /// Asks the user to pick a store document first. Cancel ends the action without showing the
        /// original dialog. A successful download opens the original dialog with the local copy
        /// preselected, and otherwise the original dialog opens unchanged.
        /// </summary>
        private void AddFileClick(object sender, EventArgs e)
        {
            // Passed by reference, so the selection dialog may change it.
            bool needPublishedVersion = true;

            string actualPath = null;
            //CSDEV-641
            string onlySelectFilter = "";
            // The empty filter and path leave the selection unrestricted.
            var selectResult = Dms.Provider.UI.SelectDocument(LocalizedStrings.AddFileHook_AddFileClick_Select_document_to_eTransmit, onlySelectFilter, string.Empty,
                                     false, false, ref needPublishedVersion, out actualPath);
            if (DmsApi.DmsDialogResult.Cancel == selectResult)
            {
                return;
            }
            else if (DmsApi.DmsDialogResult.OK == selectResult)
            {
                string localPath;
                // Force refreshes the local copy even if one exists; if this fails, control falls
                // through to the plain original dialog.
                if (Dms.Provider.Document.UpdateLocalCopy(actualPath, DmsApi.UpdateDocumentFlags.Force, out localPath))
                {
                    // The FileNameHook puts the downloaded path into the system file dialog's file
                    // name control while the original handler runs.
                    FileNameHook hook = new FileNameHook((int)Controls.fileNameEditControl, false);
                    hook.FileNameToSelect = localPath;
                    using (new WinHooks(hook))
                    {
                        _addFileOriginal.Invoke(sender, e);
                    }
                    return;
                }
            }

            // Reached for any result other than OK or Cancel, or when the download fails.
            _addFileOriginal.Invoke(sender, e);
        }

        /// <summary>
        /// Forwards to the original handler without change.
        /// </summary>
        private void removeFile_Click(object sender, EventArgs e)
        {
            _removeFileOriginal.Invoke(sender, e);
        }
    }
}
