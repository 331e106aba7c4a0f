/*
 * Handles a reload-latest command in two phases that share state through `_newAttachments`.
 * `WillStart` reloads the project document and gathers the active document's current references.
 * It then records which attachments of the reloaded project item have no matching reference and
 * recreates the item's IFC attachments. `Ended` works only for items stored in a
 * `UmpModelDatabase` repository. For each recorded attachment it finds the matching link element,
 * updates it from the IFC file inside a transaction when the source is an IFC-family file, and
 * reloads the link. Finally it refreshes the project view model.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Messages;
using ProjectPlugin.Utils;
using Document = Autodesk.Revit.DB.Document;
using Element = Autodesk.Revit.DB.Element;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    class ReloadLatestHandler : CommandHandler
    {
        /// <summary>
        /// Filled by `WillStart` and consumed by `Ended`; cleared at the start of each `WillStart`
        /// so a run never sees attachments from an earlier one.
        /// </summary>
        private readonly List<Attachment> _newAttachments = new List<Attachment>();
        public override bool? WillStart(object parameter)
        {
            using (new ScopesLogger())
            {
                _newAttachments.Clear();
                // Without a project item for the active document, nothing is reloaded or recorded.
                var item = RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document, true, true, false);
                if (null == item)
                {
                    return null;
                }

                ProjectPlugin.Application.Instance.ProjectDocument.Reload(true);
                    
                // Current project references are collected so that updated project assets
                // can be compared with them before resyncing IFC links and models
                List<Attachment> newReferences = ReferenceUtils.GetReferencesForProject(Application.UIApp.ActiveUIDocument.Document, Application.Instance.ProjectDocument.Project);

                // Fetched again after the reload so the attachments come from the reloaded
                // project.
                item = RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document, true, true, false);

                if (item != null && (item as NamedWithAttachments).Attachments != null && (item as NamedWithAttachments).Attachments.Any())
                {

                    foreach (var reference in (item as NamedWithAttachments).Attachments.Where(att => att.ProjectItem != null))
                    {
                        bool isMapped;
                        ProjectPlugin.Application.Instance.ProjectDocument.GetMappedPath(reference.ProjectItem, true, out isMapped);
                        if (null == reference.ProjectItem)
                        {
                            continue;
                        }                            

                        // If the updated project item already has a current attachment, the IFC link
                        // needs no reimport; otherwise it is added to the list of new attachments
                        if (newReferences.Any((Attachment at) => at.ProjectItem != null && at.ProjectItem.Id == reference.ProjectItem.Id))
                        {
                            continue;
                        }

                        _newAttachments.Add(reference);
                    }

                    // Recreation is applied to all of the item's attachments, not only the newly
                    // recorded ones.
                    ReferenceUtils.RecreateIfcAttachments( ProjectPlugin.Application.Instance.ProjectDocument, (item as NamedWithAttachments).Attachments);
                }
            }
            // Both paths return null.
            return null;
        }

        public override void Ended(object parameter)
        {
            using (new ScopesLogger())
            {
                // Fetched before the early return, so when no new attachments were recorded the
                // method returns without refreshing the view model.
                var item = RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document, true, true, false);
                if ( !_newAttachments.Any() )
                {
                    return;
                }
                else
                {

                    // Only items whose document lives in a `UmpModelDatabase` repository have
                    // their links updated.
                    if (item.Document == null || item.Document.Repository == null || item.Document.Repository.RepositoryType != RepositoryType.UmpModelDatabase) return;

                    foreach (var attachment in _newAttachments)
                    {
                        var doc = ProjectPlugin.Application.Instance.UIApp.ActiveUIDocument.Document;
                        // A separate transaction per attachment, so the catch can roll back just
                        // the one that failed.
                        var pTrans = new Transaction(doc, "IFCUpdate");

                        try
                        {
                            var proj = attachment.ProjectItem.ParentFolder.Project;
                            var references = ProjectPlugin.Utils.ReferenceUtils.GetReferencesForProject(doc, proj);
                            var theRef =
                                references.FirstOrDefault(r => r.ProjectItem != null && r.ProjectItem.Id == attachment.ProjectItem.Id);
                            if (null == theRef)
                                continue;

                            // The reference `Tag` is cast to `ElementId`; a failed cast or a
                            // missing element is handled by the catch for that attachment only.
                            var refElement = doc.GetElement((ElementId)theRef.Tag);
                            if (refElement is RevitLinkType)
                            {

                                var link = (RevitLinkType)refElement;

                                var extension = ProjectPlugin.Utils.RevitUtils.TryToLower(Path.GetExtension(theRef.ProjectItem.Document.OriginalName));
                                // The lower-cased extension is tested as a substring of one
                                // combined string, so `.ifc`, `.ifczip` and `.ifcxml` all match.
                                if (extension != null && (".ifc.ifczip.ifcxml".Contains(extension)))
                                {
                                    bool isMapped;
                                    var mappedPath = ProjectPlugin.Application.Instance.ProjectDocument.GetMappedPath(theRef.ProjectItem, true, out isMapped);

                                    // `UpdateFromIFC` reads the mapped IFC path and writes next to
                                    // it with ".rvt" appended, inside the transaction and the
                                    // browser command context; the returned result is not checked
                                    // before the link is loaded.
                                    ZalteRenBrowserCommand.ExecuteInCommandContext(() =>
                                    {
                                        pTrans.Start();
                                                link.UpdateFromIFC(doc, mappedPath, mappedPath + ".rvt", true);
                                        pTrans.Commit();

                                                return true;
                                    }
                                    );

                                    link.Load();
                                }
                                else
                                {
                                    link.Load();
                                }
                            }
                            else
                            {
                                // References whose element is not a `RevitLinkType` are logged and
                                // skipped.
                                Ump.Provider.WriteError(string.Format(LocalizedStrings.The_link_cannotbe_updated, attachment.Name));
                                continue;
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors are logged per attachment, and the loop carries on with the
                            // next one.
                            if (pTrans.HasStarted())
                                pTrans.RollBack();
                            Ump.Provider.WriteError(string.Format(LocalizedStrings.CannotReload, attachment.Name));
                        }
                    }
                }

                if (null != ProjectPlugin.Application.Instance.ProjectViewModel)
                {
                    ProjectPlugin.Application.Instance.ProjectViewModel.Update(item);
                }
            }
        }

        public override void Dispose()
        {
        }
    }
}
