/*
 * Reacts to Revit document events and keeps the project store in step with them. The opening
 * handler resolves the project behind a file path and then opens, reloads or retires it. The
 * opened handler updates attributes and reloads links, unless the opening step rejected that same
 * project. The saved and synchronized handlers compare the model's references with the stored
 * attachments and rewrite them under a project lock. The closing and closed handlers share
 * _docIdToDoc and _needOpenProjectWindow: the first records the storage id and pane state, and the
 * second closes the stored document and shows the project browser again. Some printing and export
 * events are re-raised to this class's subscribers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using DmsApi.Interfaces;
using DmsApi.Storage;
using ProjectPlugin.RevitServer;
using ProjectPlugin.Utils;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Messages;
using SolriLia;
using Ump = ZalteRenPresentation.Messages.Ump;

namespace ProjectPlugin.CommandHandlers
{
    // ReSharper disable once InconsistentNaming
    public class Documents
    {
        #region private members

        private UIControlledApplication _application;
        /// <summary>
        /// Maps the Revit event DocumentId to the storage id captured in DocumentClosingHandler.
        /// DocumentClosedHandler removes each entry as it reads it, and a repeated close of the
        /// same DocumentId overwrites the earlier value.
        /// </summary>
        private readonly Dictionary<int, nint> _docIdToDoc = new Dictionary<int, nint>();

        #endregion

        #region constructors

        public Documents(UIControlledApplication application)
        {
            _application = application;
        }

        #endregion //constructors

        #region landlers

        #region Prinitng

        internal void ViewPrintingHandler(object sender, ViewPrintingEventArgs e)
        {
        }

        /// <summary>
        /// Re-raised with the original sender and arguments; nothing happens when there are no
        /// subscribers.
        /// </summary>
        public event System.EventHandler<ViewPrintedEventArgs> ViewPrinted;
        internal void ViewPrintedHandler(object sender, ViewPrintedEventArgs e)
        {
            if (null != ViewPrinted)
                ViewPrinted(sender, e);
        }

        public event System.EventHandler<DocumentPrintingEventArgs> DocumentPrinting;
        internal void DocumentPrintingHandler(object sender, DocumentPrintingEventArgs e)
        {
            if (null != DocumentPrinting)
                DocumentPrinting(sender, e);
        }

        internal void DocumentPrintedHandler(object sender, DocumentPrintedEventArgs e)
        {

        }

        #endregion Printing

        #region Exporting

        public event System.EventHandler<FileExportedEventArgs> FileExported;

        internal void FileExportingHandler(object sender, FileExportingEventArgs e)
        {
        }

        internal void FileExportedHandler(object sender, FileExportedEventArgs e)
        {
            if (null != FileExported)
                FileExported(sender, e);
        }

        #endregion //Exporting

        #region Import/Export

        internal void FileImportingHandler(object sender, FileImportingEventArgs e)
        {
        }

        internal void FileImportedHandler(object sender, FileImportedEventArgs e)
        {

        }

        internal void FamilyLoadedIntoDocumentHandler(object sender, FamilyLoadedIntoDocumentEventArgs e)
        {

        }

        #endregion //Import/Export

        #region SaveAs
        internal void DocumentSavingAsHandler(object sender, DocumentSavingAsEventArgs e)
        {

        }

        /// <summary>
        /// Only refreshes command availability, and is skipped when no project view model is
        /// loaded.
        /// </summary>
        internal void DocumentSavedAsHandler(object sender, DocumentSavedAsEventArgs e)
        {
            if (null != Application.Instance.ProjectViewModel)
                Application.Instance.ProjectViewModel.UpdateCommandsAvailability();
        }

        #endregion //SaveAs

        #region Save

        // DocumentSaving
        // DocumentSaved

        internal void DocumentSavingHandler(object sender, DocumentSavingEventArgs e)
        {

        }

        /// <summary>
        /// Rewrites the stored attachments of a project item when the saved model's references no
        /// longer match them. Local copies are ignored, and only items whose parent folder has the
        /// Projects role are handled.
        /// </summary>
        internal void DocumentSavedHandler(object sender, DocumentSavedEventArgs e)
        {
            var scopeWatch = new ScopesLogger();
            try
            {
                if (RevitUtils.IsLocalCopy(e.Document))
                    return;
                var item = RevitUtils.GetProjectItem(e.Document, true, true);
                var project = Application.Instance.ProjectDocument;
                if (item != null && item.ParentFolder.FolderRole == FolderRole.Projects)
                {
                    // References are rebuilt from the saved model against the loaded project and
                    // compared with item.Attachments; when they are the same, the handler ends
                    // without taking a lock.
                    var attachments = ReferenceUtils.GetReferencesForProject(e.Document, Application.Instance.ProjectDocument.Project);
                    if (!ReferenceUtils.AreSame(attachments, item.Attachments))
                    {
                        // The locker is disposed in the finally block on every path, including the
                        // early return when the lock could not be taken.
                        var l = new ProjectLocker(project);
                        try
                        {
                            if (!l.Locked)
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Documents_DocumentSavedHandler_Cannot_lock_project, LocalizedStrings.Documents_DocumentSavedHandler_Update_document_refereces,
                                    MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }

                            // The item is fetched again once the lock is held, and the new
                            // attachments are merged with the existing ones through
                            // UpdatePropertiesByExisting before being linked back to the item.
                            item = RevitUtils.GetProjectItem(e.Document, true, true);
                            item.Attachments = attachments.UpdatePropertiesByExisting(item.Attachments);
                            item.LinkAttachmentsToThis();

                            // NeedUpdate is set only on this path; the failed-lock return leaves
                            // it unset.
                            l.NeedUpdate = true;
                            if (null != Application.Instance.ProjectViewModel)
                                Application.Instance.ProjectViewModel.Update(item);
                        }
                        finally
                        {
                            (l as IDisposable).Dispose();
                        }
                    }
                }
            }
            finally
            {
                (scopeWatch as IDisposable).Dispose();
            }
        }

        #endregion //Save

        #region Sync central/local

        /// <summary>
        /// Documents without a project item return before any reload. Otherwise the project is
        /// reloaded and GetMappedPath is called for each attachment that has a project item, with
        /// its up-to-date flag discarded.
        /// </summary>
        internal void DocumentSynchronizingWithCentral(object sender, DocumentSynchronizingWithCentralEventArgs e)
        {
            using (new ScopesLogger())
            {
                var item = RevitUtils.GetProjectItem(e.Document, true, true);
                if (null == item)
                    return;
                #region reload project

                Application.Instance.ProjectDocument.Reload(true);
                // The item is read again after the reload, and the instance read before the reload
                // is not used further.
                item = RevitUtils.GetProjectItem(e.Document, true, true);
                if (item != null && null != item.Attachments && item.Attachments.Any())
                {
                    foreach (var att in item.Attachments.Where(att => att.ProjectItem != null))
                    {
                        bool isUpToDate;
                        Application.Instance.ProjectDocument.GetMappedPath(att.ProjectItem, true, out isUpToDate);
                    }
                }

                #endregion //reload project
            }
        }

        /// <summary>
        /// Performs the same reference check and locked rewrite as DocumentSavedHandler, but with
        /// no local-copy check and no folder-role filter: any document that resolves to a project
        /// item is handled.
        /// </summary>
        internal void DocumentSynchronizedWithCentral(object sender, DocumentSynchronizedWithCentralEventArgs e)
        {
            var scopeWatch = new ScopesLogger();
            try
            {
                var item = RevitUtils.GetProjectItem(e.Document, true, true);
                var project = Application.Instance.ProjectDocument;
                if (item != null)
                {
                    var attachments = ReferenceUtils.GetReferencesForProject(e.Document, Application.Instance.ProjectDocument.Project);
                    if (!ReferenceUtils.AreSame(attachments, item.Attachments))
                    {
                        var l = new ProjectLocker(project);
                        try
                        {
                            if (!l.Locked)
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.Documents_DocumentSavedHandler_Cannot_lock_project, LocalizedStrings.Documents_DocumentSavedHandler_Update_document_refereces,
                                    MessageBoxButton.OK, MessageBoxImage.Error);
                                return;
                            }
                                
                            item = RevitUtils.GetProjectItem(e.Document, true, true);
                            item.Attachments = attachments.UpdatePropertiesByExisting(item.Attachments);
                            item.LinkAttachmentsToThis();

                            l.NeedUpdate = true;
                            if (null != Application.Instance.ProjectViewModel)
                                Application.Instance.ProjectViewModel.Update(item);
                        }
                        finally
                        {
                            (l as IDisposable).Dispose();
                        }
                    }
                }
            }
            finally
            {
                (scopeWatch as IDisposable).Dispose();
            }
        }

        #endregion //Sync central/local

        #region Open
        // DocumentOpening
        // DocumentOpened

        internal void DocumentOpeningHandler(object sender, DocumentOpeningEventArgs e)
        {
            // Resolves the file being opened to a project id. Revit Server paths ask the server,
            // A360 paths leave the id null and so return, and other paths read the id from the
            // file. When BasicFileInfo marks a file as a local copy, it is registered and its
            // central path is used for the later item lookup.
            var scopeWatch = new ScopesLogger();
            try
            {
                var project = e.PathName;
                ProjectId odmaId = null;
                if (RevitServerProvider.LooksLikeRevitServerPath(e.PathName))
                    odmaId = Application.Instance.RevitServer.GetProjectId(e.PathName);
                else if (!RevitUtils.IsA360Path(e.PathName))
                {
                    try
                    {
                        // The id is assigned before BasicFileInfo.Extract runs, so if extraction
                        // throws, the id is kept, the error is logged and the original path is
                        // used.
                        odmaId = RevitUtils.GetProjectId(e.PathName);
                        var fileInfo = Autodesk.Revit.DB.BasicFileInfo.Extract(e.PathName);
                        if (null != fileInfo && fileInfo.IsLocal)
                        {
                            Application.Instance.RegisterLocalCopy(e.PathName, fileInfo.CentralPath);
                            project = fileInfo.CentralPath;
                        }
                    }
                    catch (System.Exception ex)
                    {
                        ((ILogger)Dms.Provider).WriteError(@"Cannot get BasicFileInfo because:" + ex.Message);
                    }
                }
                if (null == odmaId)
                    return;

                // A refused open or a disconnected project stores the id in
                // ProjectRejectedToLogin, which DocumentOpenedHandler reads afterwards.
                if (!Application.Instance.ProjectDocManager.OpenProject(odmaId, true))
                {
                    ProjectRejectedToLogin = odmaId;
                    return;
                }
                // Reloads only when the last reload is more than 15 seconds old: 20 seconds
                // triggers a reload, while exactly 15 does not.
                if ((System.DateTime.Now - Application.Instance.ProjectDocument.LastTimeReloaded).TotalSeconds > 15)
                    Application.Instance.ProjectDocument.Reload(true, false);
                if (!Application.Instance.ProjectDocument.IsConnected)
                {
                    ProjectRejectedToLogin = odmaId;
                    return;
                }
                // A deleted project is closed and its project file renamed by appending
                // .dms_deleted. An existing file with that name is deleted first, because
                // File.Move does not overwrite. Rename failures are only logged.
                if (Application.Instance.ProjectDocument.IsDeleted)
                {
                    var path = Application.Instance.ProjectDocument.Project.ProjectPath;
                    Application.Instance.ProjectViewModel.CloseCmdExecute(null);
                    try
                    {
                        var destFile = path + ".dms_deleted";
                        if (System.IO.File.Exists(destFile))
                            System.IO.File.Delete(destFile);
                        System.IO.File.Move(path, destFile);
                    }
                    catch (System.Exception ex)
                    {
                        ((ILogger)Dms.Provider).WriteError(ex.Message);
                    }
                    return;
                }
                // Searches only the Drawings folder role, using the central path for local copies.
                // Attachment paths are then mapped, with the negation of
                // IntegrationServices.SilentDocumentOpen as the fourth argument, before IFC
                // attachments are recreated.
                var item = Application.Instance.ProjectDocument.Project.GetItemByPathAndFolder(project, FolderRole.Drawings);
                if (item != null && item.Attachments != null && item.Attachments.Any())
                {
                    foreach (var att in item.Attachments.Where(att => att.ProjectItem != null))
                    {
                        bool isUpToDate;
                        Application.Instance.ProjectDocument.GetMappedPath(att.ProjectItem, true, out isUpToDate, !IntegrationServices.SilentDocumentOpen);
                    }
                    ReferenceUtils.RecreateIfcAttachments(Application.Instance.ProjectDocument, item.Attachments);
                    
                }
            }
            finally
            {
                (scopeWatch as IDisposable).Dispose();
            }
        }

        /// <summary>
        /// If Revit project was rejected available project cannot opened because user does not signed in, project check out to different OS user or other reason
        /// </summary>
        public ProjectId ProjectRejectedToLogin { get; private set; }

        /// <summary>
        /// Runs after DocumentOpeningHandler. Local copies are registered against their central
        /// path. If the opening step rejected a project and this document's associated project has
        /// the same Odmaid, the rest is skipped. In every case the rejection mark is cleared here,
        /// so it affects only one open.
        /// </summary>
        internal void DocumentOpenedHandler(object sender, DocumentOpenedEventArgs e)
        {
            var scopeWatch = new ScopesLogger();
            try
            {
                if (null == e.Document)
                    return;
                if (RevitUtils.IsLocalCopy(e.Document))
                    Application.Instance.RegisterLocalCopy(e.Document.PathName, ModelPathUtils.ConvertModelPathToUserVisiblePath(e.Document.GetWorksharingCentralModelPath()));

                if (null != ProjectRejectedToLogin)
                {
                    var associatedProject = RevitUtils.GetAssociatedProject(e.Document);
                    if (!string.IsNullOrEmpty(associatedProject))
                    {
                        var projectId = new ProjectId(associatedProject);
                        if (projectId.Odmaid == ProjectRejectedToLogin.Odmaid)
                        {
                            ProjectRejectedToLogin = null;
                            return;
                        }
                    }
                    ProjectRejectedToLogin = null;
                }
                // The stored document found by path receives the Revit document id, which
                // DocumentClosingHandler later uses to find it by id.
                var doc = Application.Instance.Storage.GetByPath(e.Document.PathName);
                if (null != doc)
                    doc.AppID = RevitUtils.GetDocumentID(e.Document);

                var item = RevitUtils.GetProjectItem(e.Document, true, true);
                var project = Application.Instance.ProjectDocument;
                if (item != null)
                {
                    // Attributes are written into the model only for items under the Projects
                    // folder, and only when the project enables UpdateDrawingAttributesOnOpen.
                    if (item.ParentFolder.FolderRole == FolderRole.Projects && project.Project.UpdateDrawingAttributesOnOpen)
                    {
                        RevitUtils.UpdateAttributes(e.Document, item, project, true);
                    }
                    var attachments = ReferenceUtils.GetReferencesForProject(e.Document, project.Project);
                    if (attachments != null && attachments.Any())
                    {
                        foreach (var att in attachments)
                        {
                            bool isUpToDate;
                            var path = project.GetMappedPath(att.ProjectItem, true, out isUpToDate, !IntegrationServices.SilentDocumentOpen);
                            // Only up-to-date attachments are handled, and att.Tag must hold the
                            // link's ElementId. Links whose mapped path ends in .ifc, in any
                            // letter case, are not loaded; other Revit link types are.
                            if (isUpToDate)
                            {
                                var rvtElement = e.Document.GetElement((ElementId)att.Tag);
                                if (rvtElement is RevitLinkType)
                                {
                                    var link = (RevitLinkType)rvtElement;
                                    if (path.EndsWith(@".ifc", System.StringComparison.OrdinalIgnoreCase))
                                        continue;
                                    link.Load();
                                }
                            }
                        }
                    }
                }
            }
            finally
            {
                (scopeWatch as IDisposable).Dispose();
            }
        }


        #endregion //Open

        #region Close

        /// <summary>
        /// Captures the state that DocumentClosedHandler needs. The pane state is read only while a
        /// document is active; otherwise _needOpenProjectWindow keeps its previous value. Documents
        /// unknown to storage are not recorded, so the closed handler does nothing for them.
        /// </summary>
        internal void DocumentClosingHandler(object sender, DocumentClosingEventArgs e)
        {
            var scopesWatcher = new ScopesLogger();
            try
            {
                var activeUi = Application.Instance.UIApp.ActiveUIDocument;
                if (null != activeUi)
                {
                    var projectWindow = Application.Instance.UIApp.GetDockablePane(Application.Instance.ZalteRenBrowserId);
                    _needOpenProjectWindow = projectWindow.IsShown();
                }
                var docID = RevitUtils.GetDocumentID(e.Document);
                var doc = Application.Instance.Storage.GetById(docID);
                if (null == doc)
                    return;
                if (_docIdToDoc.ContainsKey(e.DocumentId))
                    _docIdToDoc[e.DocumentId] = docID;
                else
                    _docIdToDoc.Add(e.DocumentId, docID);
            }
            finally
            {
                (scopesWatcher as System.IDisposable).Dispose();
            }
        }

        /// <summary>
        /// Set while closing when the project browser pane is shown, and read after closing to
        /// decide whether to show it again.
        /// </summary>
        private bool _needOpenProjectWindow;
        /// <summary>
        /// Consumes the entry recorded while closing: the entry is removed, CloseDialog is called
        /// with the check-in caption and the stored document's OdmaId, and the stored document is
        /// closed. When no document remains active and the pane was shown before, the project
        /// browser is shown again and command availability is refreshed.
        /// </summary>
        internal void DocumentClosedHandler(object sender, DocumentClosedEventArgs e)
        {
            var scopesWatcher = new ScopesLogger();
            try
            {
                if (_docIdToDoc.TryGetValue(e.DocumentId, out var docID))
                {
                    _docIdToDoc.Remove(e.DocumentId);
                    var doc = Application.Instance.Storage.GetById(docID);
                    if (null != doc)
                    {
                        Dms.Provider.UI.CloseDialog(LocalizedStrings.Documents_DocumentClosedHandler_Document_check_in,
                            new List<string> { doc.OdmaId }, false);
                        doc.Close();
                    }
                }
                if (null == Application.Instance.UIApp.ActiveUIDocument && _needOpenProjectWindow)
                {
                    Application.Instance.ProjectBrowser.Show(Application.Instance.ProjectViewModel);
                    if (null != Application.Instance.ProjectViewModel)
                        Application.Instance.ProjectViewModel.UpdateCommandsAvailability();
                }
            }
            finally
            {
                (scopesWatcher as IDisposable).Dispose();
            }
        }

        #endregion //Close

        internal void DocumentChangedHandler(object sender, DocumentChangedEventArgs e)
        {
        }

        #endregion //landlers
    }
}
