/*
 * Opens project items from the loaded project in Revit or in other applications, and links the
 * active Revit document to the loaded project. OpenCommandPwdiHandler.WillStart reloads the
 * project and finds the item again by Id. It then branches on the repository type: Vw items go
 * through the Provider and Storage APIs, Native and ShadowReadOnly items are opened as files on
 * disk, Document items open from a Revit model path, and A360 items open through the cloud
 * commands. Central Revit files on disk go through OpenRevitFile, which chooses between a detached
 * local copy and a direct open. OpenAttachmentCommandPwdiHandler hands its work to an inner
 * OpenCommandPwdiHandler, and every WillStart in this file returns false on each of its paths.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using DmsApi;
using DmsApi.Storage;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.Utils;
using ProjectPlugin.Utils.Dms;
using ProjectPlugin.Cloud;
using Message = PwdiProjectPresentation.Messages.Ump;

namespace ProjectPlugin.ProjectCmdHandlers
{
    /// <summary>
    /// Handles the open, open read-only and open local copy commands for a single project item.
    /// </summary>
    public class OpenCommandPwdiHandler : PwdiProjectCmdHandlerBase<ProjectItem>
    {
        /// <summary>
        /// The read-only mode that applies to the current run. WillStart can switch it to true
        /// after the user accepts a read-only fallback, so it is reset at the start of every run.
        /// </summary>
        private bool _readOnly;
        /// <summary>
        /// The read-only mode asked for at construction. _readOnly is restored from it so that a
        /// fallback in one run does not carry over to the next.
        /// </summary>
        private readonly bool _requestedReadOnly;
        /// <summary>
        /// When true, central files are opened as detached local copies without asking, and files
        /// that are not central are rejected with an error.
        /// </summary>
        private readonly bool _createLocalCopy;
        /// <summary>
        /// When true, a Vw read-write open posts Revit's Open and Detach command with a file-dialog
        /// hook, instead of calling OpenAndActivateDocument.
        /// </summary>
        private readonly bool _eventContext;

        /// <summary>
        /// The base id is OpenReadOnlyCommand when readOnly is set, otherwise OpenCommand, and
        /// createLocalCopy then overrides it. For example, (readOnly: true, createLocalCopy: true)
        /// ends with OpenLocalCopyCommand.
        /// </summary>
        public OpenCommandPwdiHandler(bool readOnly = false, bool createLocalCopy = false, bool eventContext = false)
            : base(readOnly ? CommandId.OpenReadOnlyCommand : CommandId.OpenCommand)
        {
            _readOnly = readOnly;
            _requestedReadOnly = readOnly;
            _createLocalCopy = createLocalCopy;
            _eventContext = eventContext;

            if (createLocalCopy)
                Id = CommandId.OpenLocalCopyCommand;
        }

        /// <summary>
        /// Reads the file header to learn whether the file is a central model, then either posts a
        /// detach-open or opens the file directly. Returns false only when the user cancels or a
        /// local copy is asked for on a non-central file. It returns true after any open attempt,
        /// including one whose failure was already reported.
        /// </summary>
        private bool OpenRevitFile(string localPath)
        {
            var fileInfo = Autodesk.Revit.DB.BasicFileInfo.Extract(localPath);
            bool openLocal = false;

            // Stays false for non-central files, so the read-only error case in the catch below
            // can only match eTransmitted central files.
            bool etransmitted = false;
            if (fileInfo.IsCentral)
            {
                var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(localPath);
                etransmitted = TransmissionData.IsDocumentTransmitted(modelPath);

                // Starts at No so the Cancel check is skipped when no prompt is shown. With
                // _createLocalCopy the || short-circuits and skips the prompt. Otherwise the
                // prompt's answer is stored in result inside the condition: Yes opens a local
                // copy, No opens the central directly, and Cancel aborts.
                MessageBoxResult result = MessageBoxResult.No;
                if (etransmitted)
                {
                    Message.Provider.WriteInfo("Opening eTransmitted model", false);
                }
                else if (_createLocalCopy || (result = Message.Provider.MsgBox(LocalizedStrings.You_are_opening_cf, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)) == MessageBoxResult.Yes)
                    openLocal = true;

                // Only a Cancel from the prompt above stops the open; a No falls through to the
                // direct open.
                if (result == MessageBoxResult.Cancel)
                    return false;
            }
            else if (_createLocalCopy)
            {
                // A local copy makes sense only for a central model, so a plain file is refused in
                // local-copy mode.
                Message.Provider.MsgBox(LocalizedStrings.Document_is_not_cf, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            if (openLocal)
                using (new WinHooks(new FileOpenHook(true, false) { FileNameToSelect = localPath }))
                    using (new ClassicIntegration.Disable())
                    {
                        // The hook preselects localPath in the file dialog, and ClassicIntegration
                        // is disabled while the Open and Detach command is sent to the main window
                        // as WM_COMMAND. SendMessage waits for the window to handle the message,
                        // so both scopes are still in place during that handling.
                        var c = RevitCommandId.LookupPostableCommandId(PostableCommand.OpenAndDetachFiles);
                        Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(c.Id), IntPtr.Zero);
                    }
            else
                try
                {
                    // Non-central files, and central files where the user chose No, open directly
                    // at their local path.
                    Application.Instance.UIApp.OpenAndActivateDocument(localPath);
                }
                catch (FileAccessException fex)
                {
                    // Shows the "could not be saved" message only when all three hold: the model
                    // is eTransmitted, the exception carries this exact HResult, and the file has
                    // the ReadOnly attribute. The read-only variant of the text is picked from
                    // _readOnly.
                    if (etransmitted && fex.HResult == unchecked((int)0x80131500) && (File.GetAttributes(localPath) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                    {
                        Message.Provider.MsgBox(_readOnly ? LocalizedStrings.TheROModelCouldNotBeSaved : LocalizedStrings.TheModelCouldNotBeSaved, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    else
                    {
                        Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
                catch
                {
                    Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                }

            // Returns true even when the catch blocks above reported a failure.
            return true;
        }

        /// <summary>
        /// Compares extensions in lower case, so "Model.RVT" matches. A name such as "a.rvt.bak"
        /// does not match, because only the final extension is checked.
        /// </summary>
        private bool IsRevitDocument(string localPath)
        {
            return localPath.ToLower().EndsWith(".rvt") ||
                   localPath.ToLower().EndsWith(".rfa") ||
                   localPath.ToLower().EndsWith(".rte");
        }

        /// <summary>
        /// Refreshes the local copy with the NoLock flag, adds the ReadOnly attribute to the file's
        /// existing attributes, and opens the file in Revit. Any failure to open is shown as a
        /// message and not rethrown.
        /// </summary>
        private void OpenPWDocAsReadOnly(string repositoryId, string localPath)
        {
            Provider.Document.UpdateLocalCopy(repositoryId, UpdateDocumentFlags.NoLock, out string unused);
            File.SetAttributes(localPath, File.GetAttributes(localPath) | FileAttributes.ReadOnly);
            try
            {
                Application.Instance.UIApp.OpenAndActivateDocument(localPath);
            }
            catch
            {
                Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// The item passed in is used only for its Id. The item actually used comes from the
        /// project data reloaded below.
        /// </summary>
        public override bool WillStart(ProjectItem itm)
        {
            using (new ScopesLogger())
            {
                // Every run starts from the mode asked for at construction, even if an earlier run
                // fell back to read-only.
                _readOnly = _requestedReadOnly;
                // Reloads before the lookup so the item and its paths reflect the current project
                // state. The item is then replaced by the entry in ItemsFlat with the same Id.
                Application.Instance.ProjectDocument.Reload(true, false);

                itm = Application.Instance.ProjectDocument.Project.ItemsFlat.FirstOrDefault(i => i.Id == itm.Id);

                // Works if nothing found and itm is null
                if (null == itm)
                {
                    Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                // An empty local path is accepted only for Document and A360 repositories. Those
                // open by repository id or path, while every other type needs a file on disk.
                string localPath = itm.GetLocalPath(true);
                if (string.IsNullOrEmpty(localPath))
                    if (itm.Document is null ||
                        (itm.Document.Repository.RepositoryType != RepositoryType.Document &&
                        itm.Document.Repository.RepositoryType != RepositoryType.A360))
                    {
                        Message.Provider.MsgBox(string.Format(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, itm.Name), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        return false;
                    }

                // Usage is recorded only once the item and its path have passed the checks above.
                Application.Instance.TrackFeatureUsage(FeatureTrackingIds.Open, null);

                // Maps the path of each attachment that has a ProjectItem before the IFC
                // attachments are recreated for this item.
                if (itm.Attachments != null && itm.Attachments.Any())
                {
                    foreach (Attachment attachment in itm.Attachments.Where(att => att.ProjectItem != null))
                        Application.Instance.ProjectDocument.GetMappedPath(attachment.ProjectItem, true, out _, false);
                    ReferenceUtils.RecreateIfcAttachments(Application.Instance.ProjectDocument, itm.Attachments, false);
                }

                if (itm.Document.Repository.RepositoryType == RepositoryType.Vw)
                {
                    if (string.IsNullOrEmpty(localPath))
                    {
                        Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        return false;
                    }

                    // A project file found in the repository is opened as the active project
                    // instead of as a document, so the open ends here.
                    if (localPath.ToLower().EndsWith(".PwdiProj".ToLower()))
                    {
                        Application.Instance.ProjectViewModel.OpenProject(itm.Document.RepositoryId);
                        return false;
                    }

                    // Files that are not Revit files are handed to other applications. In
                    // read-only mode a local copy is refreshed and, only if that succeeds, opened
                    // by shell association. Otherwise the Provider opens the file in its own
                    // application.
                    if (!IsRevitDocument(localPath))
                    {
                        if (_readOnly)
                        {
                            if (Provider.Document.UpdateLocalCopy(itm.Document.RepositoryId, UpdateDocumentFlags.None, out string unused))
                                try
                                {
                                    Process.Start(localPath);
                                }
                                catch
                                {
                                    Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document,
                                        LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                                }
                        }
                        else
                            Provider.Document.OpenInApplication(itm.Document.RepositoryId);
                        return false;
                    }

                    // Stays Undefined when Revit already has the file open, which skips both
                    // TryOpenDocument and the ConnectedToOtherDatasource check further down.
                    OpenResult openResult = OpenResult.Undefined;
                    if (!Application.Instance.IsDocumentOpened(localPath, RepositoryType.Vw))
                    {
                        Extenstions.GetOdmaidWithConnectionSwitch(localPath);
                        // A document that cannot be written is offered as read-only. No ends the
                        // open, while Yes sets _readOnly for the rest of this run.
                        if (!_readOnly && !Provider.DocumentInfo.GetIsWritable(itm.Document.RepositoryId))
                        {
                            if (MessageBoxResult.No == Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Document_cannot_be_opened_for_modification_Would_you_like_to_open_it_as_read_only_, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNo, MessageBoxImage.Question))
                                return false;
                            _readOnly = true;
                        }
                        // Ok means the classic integration opened the document itself, so nothing
                        // more is needed. Any other result continues to the Storage path below.
                        openResult = ClassicIntegration.TryOpenDocument(itm.Document.RepositoryId, _readOnly, true);
                        if (openResult == OpenResult.Ok)
                            return false;
                    }

                    // The read-only path bypasses Storage and opens the refreshed local file
                    // directly.
                    if (_readOnly)
                        OpenPWDocAsReadOnly(itm.Document.RepositoryId, localPath);
                    else
                    {
                        // A Storage entry already registered for this path is reused. Otherwise
                        // the document is opened through Storage, after the two checks below.
                        var doc = Application.Instance.Storage.GetByPath(localPath);
                        if (null == doc)
                        {
                            // Storage has no entry for the file, yet Revit has it open. The user
                            // is told, and no second copy is opened.
                            if (Application.Instance.IsDocumentOpened(localPath, RepositoryType.Vw))
                            {
                                Message.Provider.MsgBox(string.Format(LocalizedStrings.Doc0isAlreadyOpenedInRevit, Path.GetFileName(localPath)), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                                return false;
                            }

                            // When the integration reported another data source, the open is
                            // refused if any satellite file name ends in ".dat", compared without
                            // regard to case.
                            if (openResult == OpenResult.ConnectedToOtherDatasource)
                            {
                                Provider.References.GetDirectReferences(itm.Document.RepositoryId);
                                List<string> dependents = Provider.Satellites.GetAll(itm.Document.RepositoryId);
                                if (dependents.Any(d => Provider.DocumentInfo.GetFileName(d).EndsWith(".dat", StringComparison.InvariantCultureIgnoreCase)))
                                {
                                    Message.Provider.MsgBox(LocalizedStrings.DocumentIsPwButPwConnectedToOtherDataSource, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                                    return false;
                                }
                            }

                            // A null result is split by writability: a writable document gets the
                            // generic error, while a non-writable one is offered a read-only open.
                            doc = Application.Instance.Storage.Open(itm.Document.RepositoryId, OpenDocumentMode.ReadWrite);
                            if (null == doc)
                            {
                                if (Provider.DocumentInfo.GetIsWritable(itm.Document.RepositoryId))
                                    Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                                else if (MessageBoxResult.Yes == Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Document_cannot_be_opened_for_modification_Would_you_like_to_open_it_as_read_only_, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNo, MessageBoxImage.Question))
                                    OpenPWDocAsReadOnly(itm.Document.RepositoryId, localPath);
                                return false;
                            }
                        }

                        try
                        {
                            // Both branches open doc.WorkDirFilePath, the Storage working file,
                            // and not localPath. In event context the Open and Detach command is
                            // posted with that file preselected in the dialog.
                            if (_eventContext)
                                using (new WinHooks(new FileOpenHook(false, false) { FileNameToSelect = doc.WorkDirFilePath }))
                                    using (new ClassicIntegration.Disable())
                                    {
                                        var c = RevitCommandId.LookupPostableCommandId(PostableCommand.OpenAndDetachFiles);
                                        Win32.SendMessage(Application.MainWindow, Win32.WM_COMMAND, new IntPtr(c.Id), IntPtr.Zero);
                                    }
                            else
                            {
                                Application.Instance.UIApp.OpenAndActivateDocument(doc.WorkDirFilePath);
                            }
                        }
                        catch
                        {
                            Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }
                else
                {
                    // Native and ShadowReadOnly items must exist at their local path before
                    // anything is opened.
                    if (itm.Document.Repository.RepositoryType == RepositoryType.Native || itm.Document.Repository.RepositoryType == RepositoryType.ShadowReadOnly)
                    {
                        if (!File.Exists(localPath))
                        {
                            Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                            return false;
                        }

                        if (IsRevitDocument(localPath))
                        {
                            // Forced shared parameters refreshing logic
                            if (localPath.ToLower().EndsWith(".rfa") && itm.Document.Repository.RepositoryType == RepositoryType.ShadowReadOnly)
                            {
                                // For a ShadowReadOnly .rfa, looks for a project-share-mapped item
                                // in the same folder with the same base name, compared without
                                // regard to case, and a .txt extension. Its local path is resolved
                                // before the family opens, so "Door.rfa" makes "door.TXT"
                                // available.
                                string itemFilename = Path.GetFileNameWithoutExtension(itm.Document.OriginalName);
                                var associatedTxt = itm.ParentFolder.Items.FirstOrDefault(otherItm => otherItm.IsProjectShareMapped && (! string.IsNullOrEmpty(otherItm.Document.OriginalName)) &&
                                                                                                      string.Compare(Path.GetFileNameWithoutExtension(otherItm.Document.OriginalName), itemFilename, true) == 0 &&
                                                                                                      Path.GetExtension(otherItm.Document.OriginalName).ToLower() == ".txt");
                                if (null != associatedTxt)
                                    associatedTxt.GetLocalPath(true);
                            }

                            // Revit files go through the central or local-copy decision. The
                            // outcome does not change the return value.
                            OpenRevitFile(localPath);
                            return false;
                        }
                        else
                            try
                            {
                                // Files that are not Revit files are opened by shell association,
                                // and any failure is shown.
                                if (null != localPath)
                                    Process.Start(localPath);
                            }
                            catch
                            {
                                Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                                return false;
                            }
                    }
                    else if (itm.Document.Repository.RepositoryType == RepositoryType.Document)
                    {
                        // Document items are opened from a model path built from the repository
                        // id, after the user confirms that this is a central file. Opening a
                        // central while its local is open has its own message, and every other
                        // failure is reported as a Revit Server error.
                        if (Message.Provider.MsgBox(LocalizedStrings.YouAreOpeningCentralFile, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No) return false;
                        try
                        {
                            ModelPath xPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(itm.Document.RepositoryId);
                            Application.Instance.UIApp.OpenAndActivateDocument(xPath, new OpenOptions(), false);
                        }
                        catch (CannotOpenBothCentralAndLocalException)
                        {
                            Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_local_model_and_the_central_model, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                        catch
                        {
                            Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document_from_Revit_Server, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    else if (itm.Document.Repository.RepositoryType == RepositoryType.A360)
                    {
                        try
                        {
                            // The cloud open runs under a wait cursor and in command state. A
                            // false result gets the generic error, while an exception gets a
                            // message naming the repository path.
                            bool opened = false;
                            using (new WaitCursor())
                            using (new InCommandState(Application.Instance.ProjectViewModel))
                            {
                                opened = CloudDocCommands.OpenDocument(itm.Document.RepositoryId);
                            }
                            if (!opened)
                            {
                                Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_open_the_document, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                                return false;
                            }
                        }
                        catch
                        {
                            Message.Provider.MsgBox(string.Format(LocalizedStrings.OpenCommandPwdiHandler_WillStart_, itm.Document.RepositoryPath), LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }
            }
            // Every path ends with false, so all the work is done inside WillStart.
            return false;
        }
    }

    /// <summary>
    /// Stores the loaded project's id in the active Revit document, so that the document is
    /// associated with the project.
    /// </summary>
    public class AssociateCommandPwdiHandler : PwdiProjectCmdHandlerBase<Project>
    {
        public AssociateCommandPwdiHandler() : base(CommandId.AssociateCommand)
        {
        }

        public override bool WillStart(Project p)
        {
            using (new ScopesLogger())
            {
                // Only the project currently loaded in ProjectDocument is accepted, compared by
                // reference.
                if (p != Application.Instance.ProjectDocument.Project)
                    return false;

                if (Application.Instance.UIApp.ActiveUIDocument?.Document == null)
                {
                    Message.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_WillStart_No_document_is_opened, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                if (Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument)
                {
                    Message.Provider.MsgBox(LocalizedStrings.FamilyCannotBeAssociatedToProject, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                // Further conditions are checked by RevitUtils. A false result ends the command
                // with no message shown here.
                if (! RevitUtils.IsAssociateToProjectPossible(Application.Instance.UIApp.ActiveUIDocument.Document, false))
                    return false;

                // If the document already holds an association, it is parsed as a
                // SolriLia.ProjectId. A matching Odmaid means the document is already linked to
                // this project, and nothing is written.
                string value = RevitUtils.GetAssociatedProject(Application.Instance.UIApp.ActiveUIDocument.Document);
                if (!string.IsNullOrEmpty(value))
                {
                    var vaultID = new SolriLia.ProjectId(value);
                    if (vaultID.Odmaid == Application.Instance.ProjectDocument.Odmaid)
                    {
                        Message.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_Document_Already_Associated, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Information);
                        return false;
                    }
                }

                // The write runs inside the browser's command context. On success the message asks
                // the user to synchronise a workshared document or to save any other kind, because
                // the association is kept only after that.
                PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                {
                    if (RevitUtils.SetAssociatedProject(Application.Instance.UIApp.ActiveUIDocument.Document, new SolriLia.ProjectId(Application.Instance.ProjectDocument).Id))
                        Message.Provider.MsgBox(Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared ? LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_synchronised_to_keep_association : LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_saved_to_keep_association, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Information);
                    else
                        Message.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Association_is_failed, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Error);
                    return true;
                });
            }
            return false;
        }

        /// <summary>
        /// Enabled only for an open, non-family document that is not a read-only file. WillStart
        /// itself does not check the read-only flag.
        /// </summary>
        public override bool? CanExecute(Project obj)
        {
            return Application.Instance.UIApp.ActiveUIDocument?.Document != null &&
                !Application.Instance.UIApp.ActiveUIDocument.Document.IsFamilyDocument &&
                !Application.Instance.UIApp.ActiveUIDocument.Document.IsReadOnlyFile;
        }
    }

    /// <summary>
    /// Opens the project item behind an attachment by passing it to an OpenCommandPwdiHandler built
    /// with the same flags.
    /// </summary>
    public class OpenAttachmentCommandPwdiHandler : PwdiProjectCmdHandlerBase<Attachment>
    {
        /// <summary>
        /// Only the inner handler's id reflects createLocalCopy; this handler's own id depends on
        /// readOnly alone.
        /// </summary>
        private readonly OpenCommandPwdiHandler _openHandler;

        public OpenAttachmentCommandPwdiHandler(bool readOnly = false, bool createLocalCopy = false, bool eventContext = false)
            : base(readOnly ? CommandId.OpenReadOnlyCommand : CommandId.OpenCommand)
        {
            _openHandler = new OpenCommandPwdiHandler(readOnly, createLocalCopy, eventContext);
        }

        public override bool WillStart(Attachment attachment)
        {
            // An attachment with no ProjectItem cannot be resolved to a path, so it is rejected
            // before being passed on.
            if (null == attachment.ProjectItem)
            {
                Message.Provider.MsgBox(LocalizedStrings.OpenCommandPwdiHandler_WillStart_Cannot_resolve_path_for_selected_item, LocalizedStrings.OpenCommandPwdiHandler_WillStart_Open, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            // The inner handler reloads the project and finds the item again by its Id.
            return _openHandler.WillStart(attachment.ProjectItem);
        }

        public override bool? CanExecute(Attachment attach)
        {
            // Enabled only when the attachment is backed by a ProjectItem, matching the guard in
            // WillStart.
            return attach.ProjectItem != null;
        }
    }
}
