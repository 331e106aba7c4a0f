/*
 * Receives Revit application and document events and keeps the document management project in step
 * with the Revit documents. The print and export handlers only pass their arguments on to matching
 * public events, and several handlers are empty. The opening handler resolves the file's project
 * and opens it. When that fails or the project is not connected, it records the project in
 * ProjectRejectedToLogin so the opened handler that follows skips that document. The save and
 * synchronize handlers compare the document's references with the project item's attachments and,
 * when they differ, rewrite the attachments under a project lock. The closing handler stores a
 * storage ID for each document ID and the project browser's visibility, and the closed handler
 * consumes both, so closing must run before closed for the same document.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using DmsApi.Interfaces;
using DmsApi.Storage;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using SolriLia;
using ProjectPlugin.ProjectEditors;
using ProjectPlugin.RevitServer;
using ProjectPlugin.Utils;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;

namespace ProjectPlugin.CommandHandlers
{
    /// <summary>
    /// Holds the handlers to be subscribed to Revit events; its two mutable fields link each
    /// closing event to the closed event that follows it.
    /// </summary>
    public class Documents
    {
        UIControlledApplication _application;

        /// <summary>
        /// Set by DocumentClosingHandler to whether the project browser pane was shown while a
        /// document was active, and read by DocumentClosedHandler to show the pane again once no
        /// document remains active.
        /// </summary>
        bool _needOpenProjectWindow = false;
        
        /// <summary>
        /// Maps the Revit DocumentId from the closing event to the ID used by the DMS storage,
        /// because the closed event supplies only the DocumentId and the document itself can no
        /// longer be queried.
        /// </summary>
        Dictionary<int, nint> _docIdToDoc = new Dictionary<int, nint>();

        public Documents(UIControlledApplication application)
        {
            _application = application;
        }

        internal void ViewPrintingHandler(object sender, ViewPrintingEventArgs e)
        {
        }

        /// <summary>
        /// ViewPrinted, DocumentPrinting and FileExported are re-raised unchanged, with the
        /// original sender and arguments, by their handlers; each handler checks for null, so
        /// nothing is raised when there is no subscriber.
        /// </summary>
        public event EventHandler<ViewPrintedEventArgs> ViewPrinted;
        internal void ViewPrintedHandler(object sender, ViewPrintedEventArgs e)
        {
            if (ViewPrinted != null)
            {
                ViewPrinted(sender, e);
            }
        }

        public event EventHandler<DocumentPrintingEventArgs> DocumentPrinting;
        internal void DocumentPrintingHandler(object sender, DocumentPrintingEventArgs  e)
        {
            if (DocumentPrinting != null)
            {
                DocumentPrinting(sender, e);
            }
        }

        internal void DocumentPrintedHandler(object sender, DocumentPrintedEventArgs e)
        {
        }

        public event EventHandler<FileExportedEventArgs> FileExported;
        internal void FileExportingHandler(object sender, FileExportingEventArgs e)
        {
        }

        internal void FileExportedHandler(object sender, FileExportedEventArgs e)
        {
            if (FileExported != null)
            {
                FileExported(sender, e);
            }
        }

        internal void FileImportingHandler(object sender, FileImportingEventArgs e)
        {
        }

        internal void FileImportedHandler(object sender, FileImportedEventArgs e)
        {
        }

        internal void FamilyLoadedIntoDocumentHandler(object sender, FamilyLoadedIntoDocumentEventArgs e)
        {
        }

        internal void DocumentSavingAsHandler(object sender, DocumentSavingAsEventArgs e)
        {
        }

        /// <summary>
        /// After a save-as, this only refreshes which commands are enabled, and only when the
        /// project view model exists.
        /// </summary>
        internal void DocumentSavedAsHandler(object sender, DocumentSavedAsEventArgs e)
        {
            if (ProjectPlugin.Application.Instance.ProjectViewModel != null)
            {
                ProjectPlugin.Application.Instance.ProjectViewModel.UpdateCommandsAvailability();
            }
        }

        internal void DocumentSavingHandler(object sender, DocumentSavingEventArgs e)
        {
        }

        /// <summary>
        /// After a save, brings the project item's attachments in line with the links found in the
        /// document. For example, if the saved drawing gained a link that is missing from the
        /// item's attachments, AreSame fails, the project is locked and the attachment list is
        /// rebuilt from the document's references.
        /// </summary>
        internal void DocumentSavedHandler(object sender, DocumentSavedEventArgs e)
        {
            using (new ScopesLogger())
            {
                // Local workshared copies are left alone here.
                if (RevitUtils.IsLocalCopy(e.Document))
                {
                    return;
                }

                // A null result ends the handler at the following check.
                ProjectItem projectItem = RevitUtils.GetProjectItem(e.Document, true, true);
                ProjectDocument projectDocument = ProjectPlugin.Application.Instance.ProjectDocument;

                // Only items in a Drawings folder are updated.
                if (projectItem != null && projectItem.ParentFolder.FolderRole == FolderRole.Drawings)
                {
                    List<Attachment> drawingReferences = ReferenceUtils.GetReferencesForProject(e.Document, ProjectPlugin.Application.Instance.ProjectDocument.Project);
                    // The lock and rewrite happen only when the references differ from the stored
                    // attachments, so an unchanged save takes no lock.
                    if (!ReferenceUtils.AreSame(drawingReferences, projectItem.Attachments))
                    {
                        using (ProjectLocker pLocker = new ProjectLocker(projectDocument))
                        {
                            // If the lock cannot be taken, the user sees an error and the
                            // attachments stay as they were; the locker is still disposed by the
                            // using block.
                            if (!pLocker.Locked)
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Documents_DocumentSavedHandler_Cannot_lock_project, LocalizedStrings.Documents_DocumentSavedHandler_Update_document_refereces, MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }

                            // The item is fetched again after locking, and the update is applied
                            // to this instance rather than to the one read before the lock.
                            projectItem = RevitUtils.GetProjectItem(e.Document, true, true);

                            // The attachment list is replaced by the document's references, passed
                            // through UpdatePropertiesByExisting with the current attachments, and
                            // LinkAttachmentsToThis then ties the new list to this item.
                            projectItem.Attachments = drawingReferences.UpdatePropertiesByExisting(projectItem.Attachments);

                            projectItem.LinkAttachmentsToThis();

                            // Set only after the attachments changed, as the last step before the
                            // using block disposes the locker.
                            pLocker.NeedUpdate = true;

                            if (ProjectPlugin.Application.Instance.ProjectViewModel != null)
                            {
                                ProjectPlugin.Application.Instance.ProjectViewModel.Update(projectItem);
                            }
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Before synchronizing, reloads the project document and then requests the mapped path of
        /// every attachment that has a project item; a document with no project item ends the
        /// handler before any reload.
        /// </summary>
        internal void DocumentSynchronizingWithCentral(object sender, DocumentSynchronizingWithCentralEventArgs e)
        {
            using (new ScopesLogger())
            {
                ProjectItem projectItem = RevitUtils.GetProjectItem(e.Document, true, true);
                if (projectItem == null)
                    return;

                // The reload comes before the item is fetched again, so the attachments iterated
                // are those of the reloaded project.
                ProjectPlugin.Application.Instance.ProjectDocument.Reload(true);

                projectItem = RevitUtils.GetProjectItem(e.Document, true, true);
                if (projectItem != null && projectItem.Attachments != null && projectItem.Attachments.Any())
                {
                    foreach (var att in projectItem.Attachments.Where(att => att.ProjectItem != null))
                    {
                        bool blocked;

                        // Only the call's side effects matter here; the returned path and the
                        // blocked flag are discarded.
                        ProjectPlugin.Application.Instance.ProjectDocument.GetMappedPath(att.ProjectItem, true, out blocked);
                    }
                }
            }
        }

        /// <summary>
        /// After synchronizing, applies the same attachment rewrite as DocumentSavedHandler, but
        /// without its local-copy and Drawings-folder checks.
        /// </summary>
        internal void DocumentSynchronizedWithCentral(object sender, DocumentSynchronizedWithCentralEventArgs e)
        {
            using (new ScopesLogger())
            {
                ProjectItem projectItem = RevitUtils.GetProjectItem(e.Document, true, true);
                ProjectDocument projectDocument = ProjectPlugin.Application.Instance.ProjectDocument;

                if (projectItem != null)
                {
                    List<Attachment> drawingReferences = ReferenceUtils.GetReferencesForProject(e.Document, ProjectPlugin.Application.Instance.ProjectDocument.Project);
                    if (!ReferenceUtils.AreSame(drawingReferences, projectItem.Attachments))
                    {
                        using (ProjectLocker pLocker = new ProjectLocker(projectDocument))
                        {
                            if (!pLocker.Locked)
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Documents_DocumentSavedHandler_Cannot_lock_project,
                                    LocalizedStrings.Documents_DocumentSavedHandler_Update_document_refereces, MessageBoxButton.OK,
                                    MessageBoxImage.Error);
                                return;
                            }

                            projectItem = RevitUtils.GetProjectItem(e.Document, true, true);

                            projectItem.Attachments = drawingReferences.UpdatePropertiesByExisting(projectItem.Attachments);

                            projectItem.LinkAttachmentsToThis();

                            pLocker.NeedUpdate = true;

                            if (ProjectPlugin.Application.Instance.ProjectViewModel != null)
                            {
                                ProjectPlugin.Application.Instance.ProjectViewModel.Update(projectItem);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs before Revit opens a file: finds the project for the path, opens and refreshes that
        /// project, and maps the drawing's attachments before the model loads.
        /// </summary>
        internal void DocumentOpeningHandler(object sender, DocumentOpeningEventArgs e)
        {
            using (new ScopesLogger())
            {
                // Either integration flag suppresses this handler, as it does the opened, closing
                // and closed handlers that test the same flags.
                if (IntegrationServices.Basic.ARI_SkipEventsProcessing || IntegrationServices.Basic.DoNotPerformOpenCloseEvents)
                {
                    Dms.Provider.WriteTrace("Processing of this event is blocked by flag");
                    return;
                }

                string pathName = e.PathName;
                ProjectId projectId = null;
                // Revit Server paths get their project from the server provider and file paths are
                // read directly. For a workshared local copy, the local path is registered and
                // pathName switches to the central path, so the item lookup below finds the
                // central model.
                if (RevitServerProvider.LooksLikeRevitServerPath(e.PathName))
                {
                    projectId = ProjectPlugin.Application.Instance.RevitServer.GetProjectId(e.PathName);
                }
                else
                {
                    if (RevitUtils.IsA360Path(e.PathName))
                    {
                    }
                    else
                    {
                        try
                        {
                            projectId = RevitUtils.GetProjectId(e.PathName);

                            BasicFileInfo info = BasicFileInfo.Extract(e.PathName);
                            if (info != null && info.IsLocal)
                            {
                                ProjectPlugin.Application.Instance.RegisterLocalCopy(e.PathName, info.CentralPath);
                                pathName = info.CentralPath;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure here is only logged; if it came from GetProjectId,
                            // projectId stays null and the handler returns below.
                            Dms.Provider.WriteError("Cannot get BasicFileInfo because:" + ex.Message);
                        }
                    }
                }

                // A360 paths, and paths without a project, end here.
                if (projectId == null)
                {
                    return;
                }

                // When the project cannot be opened, its ID is remembered so DocumentOpenedHandler
                // skips the document it belongs to.
                if (!ProjectPlugin.Application.Instance.ProjectDocManager.OpenProject(projectId,
                    ProjectPlugin.Application.Instance.ProjectViewModel.RecentListViewModel, true))
                    {
                        ProjectRejectedToLogin = projectId;
                        return;
                    }

                // Reloads only if the last reload is more than 15 seconds old: if it was 20
                // seconds ago the project reloads, and if it was 10 seconds ago the current state
                // is kept.
                if ((DateTime.Now - ProjectPlugin.Application.Instance.ProjectDocument.LastTimeReloaded).TotalSeconds > 15)
                {
                    ProjectPlugin.Application.Instance.ProjectDocument.Reload(true, false);
                }

                // A project that is not connected is treated like one that failed to open.
                if (!ProjectPlugin.Application.Instance.ProjectDocument.IsConnected)
                {
                    ProjectRejectedToLogin = projectId;
                    return;
                }

                // A project marked deleted is closed and its project file is renamed with a
                // .dms_deleted suffix, so P.prj becomes P.prj.dms_deleted; the handler then stops.
                if (ProjectPlugin.Application.Instance.ProjectDocument.IsDeleted)
                {
                    string path = ProjectPlugin.Application.Instance.ProjectDocument.Project.ProjectPath;
                    ProjectPlugin.Application.Instance.ProjectViewModel.CloseCmdExecute(null);
                    try
                    {
                        string deletedPath = path + ".dms_deleted";
                        // File.Move throws if the target exists, so an earlier renamed file is
                        // deleted first; any IO error is logged, and the handler still returns.
                        if (File.Exists(deletedPath))
                        {
                            File.Delete(deletedPath);
                        }
                        File.Move(path, deletedPath);
                    }
                    catch (Exception ex)
                    {
                        Dms.Provider.WriteError(ex.Message);
                    }

                    return;
                }

                // For a local copy, pathName now holds the central path, so the lookup matches the
                // drawing item stored in the project.
                ProjectItem projectItem = ProjectPlugin.Application.Instance.ProjectDocument.Project.GetItemByPathAndFolder(pathName, FolderRole.Drawings);
                if (projectItem != null && projectItem.Attachments != null && projectItem.Attachments.Any())
                {
                    foreach (var att in projectItem.Attachments.Where(att => att.ProjectItem != null))
                    {
                        bool blocked;

                        // The extra argument is the inverse of
                        // IntegrationServices.SilentDocumentOpen.
                        ProjectPlugin.Application.Instance.ProjectDocument.GetMappedPath(att.ProjectItem, true, out blocked, !IntegrationServices.SilentDocumentOpen);
                    }

                    // IFC attachments are recreated only after every attachment path has been
                    // mapped.
                    ReferenceUtils.RecreateIfcAttachments(ProjectPlugin.Application.Instance.ProjectDocument, projectItem.Attachments, false);
                }
            }
        }

        /// <summary>
        /// Set by DocumentOpeningHandler when a project could not be opened or was not connected,
        /// and cleared by DocumentOpenedHandler once that handler gets past its flag and null
        /// checks.
        /// </summary>
        public ProjectId ProjectRejectedToLogin { get; private set; }

        internal void DocumentOpenedHandler(object sender, DocumentOpenedEventArgs e)
        {
            using (new ScopesLogger())
            {
                if (IntegrationServices.Basic.ARI_SkipEventsProcessing || IntegrationServices.Basic.DoNotPerformOpenCloseEvents)
                {
                    Dms.Provider.WriteTrace("Processing of this event is blocked by flag");
                    return;
                }

                if (e.Document == null)
                {
                    return;
                }

                // Registers the local copy under the user-visible path of its central model.
                if (RevitUtils.IsLocalCopy(e.Document))
                {
                    ProjectPlugin.Application.Instance.RegisterLocalCopy(
                        e.Document.PathName,
                        ModelPathUtils.ConvertModelPathToUserVisiblePath(e.Document.GetWorksharingCentralModelPath()));
                }

                // A one-shot check: the stored ID is always cleared. When it matches the
                // document's associated project by Odmaid, the rest of the handler is skipped for
                // that document.
                if (ProjectRejectedToLogin != null)
                {
                    string projectId = RevitUtils.GetAssociatedProject(e.Document);
                    if (!string.IsNullOrEmpty(projectId) && new ProjectId(projectId).Odmaid == ProjectRejectedToLogin.Odmaid)
                    {
                        ProjectRejectedToLogin = null;
                        return;
                    }

                    ProjectRejectedToLogin = null;
                }

                // Stores the Revit document ID on the DMS document found by path, so
                // DocumentClosingHandler can later find the same DMS document through GetById with
                // that ID.
                DmsDocument document = ProjectPlugin.Application.Instance.Storage.GetByPath(e.Document.PathName);
                if (document != null)
                {
                    document.AppID = RevitUtils.GetDocumentID(e.Document);
                }

                ProjectItem projectItem = RevitUtils.GetProjectItem(e.Document, true, true);
                ProjectDocument projectDocument = ProjectPlugin.Application.Instance.ProjectDocument;
                if (projectItem != null)
                {
                    // Drawing attributes are written on open only when the project asks for it.
                    if (projectItem.ParentFolder.FolderRole == FolderRole.Drawings && projectDocument.Project.UpdateDrawingAttributesOnOpen)
                    {
                        RevitUtils.UpdateAttributes(e.Document, projectItem, projectDocument, true);
                    }

                    List<Attachment> references = ReferenceUtils.GetReferencesForProject(e.Document, projectDocument.Project);
                    if (references != null && references.Any())
                    {
                        foreach (var reference in references)
                        {
                            bool blocked;
                            // Maps every reference; blocked marks a reference whose link must be
                            // reloaded.
                            string rPath = projectDocument.GetMappedPath(reference.ProjectItem, true, out blocked, !IntegrationServices.SilentDocumentOpen);
                            if (blocked)
                            {
                                // we should reload links from cached folder becase they were blocked and they are links to old locations
                                var link = e.Document.GetElement((ElementId)reference.Tag);
                                // The cast assumes reference.Tag holds an ElementId. Only Revit
                                // links are reloaded, and links whose mapped path ends in .ifc, in
                                // any letter case, are left as they are.
                                if (link is RevitLinkType)
                                {
                                    var revitLink = (RevitLinkType)link;
                                    if (!rPath.EndsWith(".ifc", StringComparison.OrdinalIgnoreCase))
                                    {
                                        revitLink.Load();
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Before a document closes, remembers the project browser pane's visibility and links the
        /// Revit DocumentId to the DMS storage ID, so DocumentClosedHandler can act after the
        /// document is gone.
        /// </summary>
        internal void DocumentClosingHandler(object sender, DocumentClosingEventArgs e)
        {
            using (new ScopesLogger())
            {
                if (IntegrationServices.Basic.ARI_SkipEventsProcessing || IntegrationServices.Basic.DoNotPerformOpenCloseEvents)
                {
                    Dms.Provider.WriteTrace("Processing of this event is blocked by flag");
                    return;
                }

                // Pane visibility is recorded only while a UI document is active; otherwise the
                // previous value stays.
                if (ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument != null)
                {
                    DockablePane pane = ProjectPlugin.Application.Instance.UIApp.GetDockablePane(ProjectPlugin.Application.Instance.PwdiProjectBrowserId);
                    _needOpenProjectWindow = pane.IsShown();
                }

                var hwnd = RevitUtils.GetDocumentID(e.Document);

                DmsDocument doc = ProjectPlugin.Application.Instance.Storage.GetById(hwnd);
                // Documents unknown to the DMS storage are not recorded, so the closed handler
                // skips the storage step for them.
                if (doc == null)
                {
                    return;
                }

                // A repeated closing event for the same DocumentId overwrites the stored ID,
                // because Add would throw on a duplicate key.
                if (_docIdToDoc.ContainsKey(e.DocumentId))
                {
                    _docIdToDoc[e.DocumentId] = hwnd;
                    return;
                }

                _docIdToDoc.Add(e.DocumentId, hwnd);
            }
        }

        /// <summary>
        /// After a document closes, closes its DMS document. When no document is left active, it
        /// also hides the issues palette and shows the project browser again if the browser was
        /// visible before.
        /// </summary>
        internal void DocumentClosedHandler(object sender, DocumentClosedEventArgs e)
        {
            using (new ScopesLogger())
            {
                if (IntegrationServices.Basic.ARI_SkipEventsProcessing || IntegrationServices.Basic.DoNotPerformOpenCloseEvents)
                {
                    Dms.Provider.WriteTrace("Processing of this event is blocked by flag");
                    return;
                }

                // 1. Remove document from DMS storage
                IntPtr hwnd;
                // The entry is removed on use, so each closing event leads to at most one storage
                // close.
                if (_docIdToDoc.TryGetValue(e.DocumentId, out hwnd))
                {
                    _docIdToDoc.Remove(e.DocumentId);

                    var document = ProjectPlugin.Application.Instance.Storage.GetById(hwnd);
                    if (document != null)
                    {
                        // The check-in dialog for the document's ODMA ID is closed before the DMS
                        // document itself.
                        Dms.Provider.UI.CloseDialog(LocalizedStrings.Documents_DocumentClosedHandler_Document_check_in, new List<String> { document.OdmaId }, false);
                        document.Close();
                    }                    
                }

                // 2. Hide Activity/Issue windows
                if (ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument == null)
                {
                    // Reached only when no UI document remains active.
                    IssuesPalette palette = ProjectPlugin.Application.Instance.IssuesPallete;
                    if (palette.Visibility == System.Windows.Visibility.Visible)
                    {
                        palette.HideWindow();
                    }

                    if (_needOpenProjectWindow)
                    {
                        ProjectPlugin.Application.Instance.ProjectBrowser.Show(ProjectPlugin.Application.Instance.ProjectViewModel);
                        if (ProjectPlugin.Application.Instance.ProjectViewModel != null)
                        {
                            ProjectPlugin.Application.Instance.ProjectViewModel.UpdateCommandsAvailability();
                        }
                    }
                }
            }
        }

        internal void DocumentChangedHandler(object sender, DocumentChangedEventArgs e)
        {
        }        
    }
}
