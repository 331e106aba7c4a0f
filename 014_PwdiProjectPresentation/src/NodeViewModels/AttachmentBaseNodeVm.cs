/*
 * Base view model for attachment tree nodes that reloads an attachment's copy. ReloadAttachment
 * first makes sure the attachment has a project item. When that item is gone, it looks for a
 * linked-document item whose repository path equals the attachment's base path and, if the user
 * agrees, relinks the attachment under a project lock. It then refreshes the copy. For a linked
 * document, UpdateItemCopy reads the mapped path and recurses through the attachments of the
 * matching master document, recording repository IDs in a SessionCollect set keyed by session ID
 * so each document is read once.
 */
using System;
using System.Linq;
using PwdiProject;
using PwdiProjectPresentation.ProjectPresentation;
using SolriLia;
using DesignMetrics;
using System.Windows;

namespace PwdiProjectPresentation.NodeViewModels
{
    public abstract class AttachmentBaseNodeVm : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Default session ID, used both for the prompt's "same for other attachments" choice and
        /// for the SessionCollect set of updated documents when the caller passes no ID.
        /// </summary>
        protected const string MsgSessionId = "SessionIdReloadAttachments";
        protected AttachmentBaseNodeVm(BaseTreeNodeWithCommandsVm parent, NamedObject namedObject, IProjectHolder ph)
            : base(parent, namedObject, ph)
        {
        }

        /// <summary>
        /// Returns null when att is null, the user declines, the project cannot be locked, the
        /// master item is missing or the update fails. Returns the attachment, possibly swapped for
        /// the master item's own instance, when its copy is updated or when it still has no project
        /// item, which only writes a warning.
        /// </summary>
        public Attachment ReloadAttachment(Attachment att, string msgSessionID = "", bool updateAttachment = true)
        {
            using (ScopesLogger l = new ScopesLogger())
            {
                if (att == null)
                {
                    return null;
                }

                // The item counts as missing both when the attachment has none and when its ID is
                // no longer in the project's flat item list.
                if (att.ProjectItem == null || _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == att.ProjectItem.Id) == null)
                {
                    // basePath is what the linked-document search compares against and what the
                    // prompt offers as the replacement.
                    string basePath = DmsExtenstions.GetMonikerWithoutVersion(att.RepositoryPath);
                    ProjectItem mstrProjItem = _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(
                                            it => it.ParentFolder != null
                                            && it.ParentFolder.FolderRole == FolderRole.LinkedDocument
                                            && it.Document != null 
                                            && it.Document.RepositoryPath == basePath);
                    if (mstrProjItem != null) 
                    {
                        if( Messages.Ump.Provider.MsgBox( String.Format(LocalizedStrings.Linked0NotAvailableUse1Instead, att.RepositoryPath, basePath), 
                            MsgSessionId, LocalizedStrings.SameForOtherAttachments, LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Reload_Reference, System.Windows.MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            // NeedUpdate is set only after the relink, so the early returns inside
                            // this block leave it unset.
                            using (ProjectLocker locker = new ProjectLocker(_ph.ProjectDocument))
                            {
                                if (!locker.Locked)
                                {
                                    Messages.Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project, LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment, MessageBoxButton.OK, MessageBoxImage.Hand);
                                    return null;
                                }

                                // Without its master item still in the project there is nothing to
                                // relink.
                                ProjectItem pi = _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == att.MasterObject.Id);
                                if (pi == null)
                                {
                                    return null;
                                }
                                if( updateAttachment)
                                {
                                    // With updateAttachment, the instance held by the master item
                                    // is changed instead of the one passed in, when it is found
                                    // there.
                                    Attachment attachmentToRemove = pi.Attachments.FirstOrDefault(at => at.Id == att.Id);
                                    if (attachmentToRemove != null)
                                        att = attachmentToRemove;                                    
                                }

                                // The linked item is looked up again now that the project is
                                // locked.
                                mstrProjItem = _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(
                                            it => it.ParentFolder != null
                                            && it.ParentFolder.FolderRole == FolderRole.LinkedDocument
                                            && it.Document != null
                                            && it.Document.RepositoryPath == basePath);
                                
                                att.ProjectItem = mstrProjItem;
                                locker.NeedUpdate = true;
                            }
                            _ph.ProjectBrowserViewModel.Update(mstrProjItem);
                        }
                        else
                        {
                            return null;
                        }
                    }
                }


                // Also reached when no replacement linked item was found: the attachment comes
                // back unchanged, with only a warning.
                if (att.ProjectItem == null)
                {
                    Messages.Ump.Provider.WriteWarning(LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Cannot_find_the_project_item_ + " " + att.Name, false);
                    return att;
                }
                bool updateSuccessfull = false;
                // Linked documents are refreshed through UpdateItemCopy; other items count as
                // updated when a local path can be obtained.
                if (att.ProjectItem.ParentFolder.FolderRole == FolderRole.LinkedDocument)
                {
                    string sessionID = msgSessionID;
                    if(string.IsNullOrEmpty(sessionID)) // if not used diring batch update
                    {
                        sessionID = MsgSessionId;
                    }
                    // The session scope wraps the whole recursive update, so a document reached
                    // through several attachments is read once.
                    using (SessionCollect<String>.Init(sessionID))
                    {
                        updateSuccessfull = UpdateItemCopy(att.ProjectItem, sessionID);
                    }
                }
                else
                {
                    // special processing for PW documents, local may be not available
                    updateSuccessfull = !string.IsNullOrEmpty(att.ProjectItem.GetLocalPath(true));
                }

                if (!updateSuccessfull)
                {
                    Messages.Ump.Provider.WriteWarning(LocalizedStrings.CannotUpdateTheDocument + " " + att.Name, false);
                    return null;
                }
                return att;
            }
        }

        private bool UpdateItemCopy(ProjectItem pi, string msgSessionID)
        {
            // A repository ID already in the session's set is reported as updated without being
            // read again.
            if (SessionCollect<string>.Contains(msgSessionID, pi.Document.RepositoryId))
            {
                return true; // already updated
            }
            bool isRead = false;
            _ph.ProjectDocument.GetMappedPath(pi, true, out isRead);
            // The ID is recorded before the referenced items are visited, so references that lead
            // back to this document end at the check above.
            SessionCollect<string>.Add(msgSessionID, pi.Document.RepositoryId);
            UpdateReferencedItemsCopies(pi, msgSessionID);
            return isRead;
        }

        /// <summary>
        /// Finds the master-document item matching pi, by repository ID when pi.IsPwMapped or by
        /// repository path when IsLocallyMapped, and updates the copy of each item it attaches. It
        /// returns true when any of those reads succeeded, and false when no master item matches.
        /// </summary>
        private bool UpdateReferencedItemsCopies(ProjectItem pi, string msgSessionID)
        {
            bool isRead = false;
            ProjectItem masterItemCopy = null;
            var allMasters = _ph.ProjectDocument.Project.ItemsFlat.Where(i => i.ParentFolder != null && i.ParentFolder.FolderRole == FolderRole.MasterDocument);
            if (pi.IsPwMapped)
            {
                masterItemCopy = allMasters.FirstOrDefault(i => i.Document.RepositoryId == pi.Document.RepositoryId);
            }
            else if(pi.IsLocallyMapped)
            {
                masterItemCopy = allMasters.FirstOrDefault(i => i.Document.RepositoryPath == pi.Document.RepositoryPath);
            }
            if (masterItemCopy != null)
            {
                foreach (Attachment att in masterItemCopy.Attachments)
                {
                    isRead |= UpdateItemCopy( att.ProjectItem, msgSessionID);
                }
            }
            return isRead;
        }

    }
}
