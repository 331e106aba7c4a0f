/*
 * Reloads an attachment by first making sure its project item still exists in the current project
 * and then refreshing that item's local copy. When the item is gone, it looks in linked folders
 * for a document with the same repository path minus version. If the user agrees, it rebinds the
 * attachment to that item while holding a project lock. Linked items are refreshed through
 * UpdateItemCopy and UpdateReferencedItemsCopies, which call each other and share a SessionCollect
 * set keyed by a session id so that each repository id is processed once per reload.
 * ReloadAttachment returns null on failure, and otherwise returns the attachment to keep.
 */
using System;
using System.Linq;
using System.Windows;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;

namespace PwdiProjectPresentation.NodeViewModels
{
    /// <summary>
    /// Attachment base node. Consist functionality that can be shared between attachments in Navigation pane and Files region
    /// </summary>
    public abstract class AttachmentBaseNodeVm : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Default session id, used when the caller passes none and always for the
        /// linked-replacement question box.
        /// </summary>
        protected const string MsgSessionId = @"SessionIdReloadAttachments";

        protected AttachmentBaseNodeVm(BaseTreeNodeWithCommandsVm parent, NamedObject namedObject, IProjectHolder ph) : base(parent, namedObject, ph)
        {
        }

        /// <summary>
        /// Returns null when att is null, the user declines, the lock fails, the master item is not
        /// found or the refresh fails. When no project item can be resolved it only logs a warning
        /// and still returns att. With updateAttachment, att may be swapped for the instance held
        /// by the master item, so callers should use the returned object.
        /// </summary>
        public Attachment ReloadAttachment(Attachment att, string msgSessionID = @"", bool updateAttachment = true)
        {
            using (new ScopesLogger())
            {
                if (att == null)
                {
                    return null;
                }

                // Enters the linked search when the attachment has no item or its item's Id is no
                // longer in the flat item list.
                if (att.ProjectItem == null ||
                    _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == att.ProjectItem.Id) ==
                    null)
                // attachment with updated project item does not exist
                // check for linked
                {
                    // The version is stripped so that a linked document matches whatever version
                    // the attachment pointed at.
                    var monikerWithoutVersion = att.RepositoryPath.GetMonikerWithoutVersion();
                    var pi = _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it =>
                        it.ParentFolder != null && it.ParentFolder.FolderRole == FolderRole.Linked &&
                        it.Document != null && it.Document.RepositoryPath == monikerWithoutVersion);
                    if (pi != null)
                    {
                        // The box offers a "same for other attachments" option under the fixed
                        // MsgSessionId, not the caller's msgSessionID.
                        if (Ump.Provider.MsgBox(
                                string.Format(LocalizedStrings.Linked0NotAvailableUse1Instead, att.RepositoryPath,
                                    monikerWithoutVersion), MsgSessionId, LocalizedStrings.SameForOtherAttachments,
                                LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Reload_Reference,
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            // The attachment is changed only while the project is locked;
                            // NeedUpdate is set only after the change is made.
                            using (var pl = new ProjectLocker(_ph.ProjectDocument))
                            {
                                if (!pl.Locked)
                                {
                                    Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                                        LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment,
                                        MessageBoxButton.OK, MessageBoxImage.Error);
                                    return null;
                                }
                                // find PI in the same Project satisfying Attachment, replace PI in Attachment with found one
                                var localPi = _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it => it.Id == att.MasterObject.Id);
                                if (localPi == null) return null;
                                if (updateAttachment)
                                {
                                    // The change is moved onto the attachment instance held by the
                                    // found master item, if it has one with the same Id.
                                    var attInReloadedObject = localPi.Attachments.FirstOrDefault(at => at.Id == att.Id);
                                    if (attInReloadedObject != null) att = attInReloadedObject;
                                }
                                // arrange changed
                                pi = _ph.ProjectDocument.Project.ItemsFlat.FirstOrDefault(it =>
                                    it.ParentFolder != null && it.ParentFolder.FolderRole == FolderRole.Linked &&
                                    it.Document != null && it.Document.RepositoryPath == monikerWithoutVersion);
                                att.ProjectItem = pi;
                                pl.NeedUpdate = true;
                            }
                            // The browser refresh runs after the locker has been disposed.
                            _ph.ProjectBrowserViewModel.Update(pi);
                        }
                        else
                            return null;
                    }
                }

                // This branch is reached when no linked replacement was found. A warning is
                // written, but the attachment is returned rather than null.
                if (att.ProjectItem == null)
                {
                    Ump.Provider.WriteWarning(LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Cannot_find_the_project_item_ + @" " +
                                                att.Name);
                    return att;
                }

                var res = false;
                // Linked items are refreshed copy by copy. Any other item counts as updated when a
                // local path can be resolved for it.
                if (att.ProjectItem.ParentFolder.FolderRole == FolderRole.Linked)
                {
                    var msgSessionIDNotNullOrEmpty = msgSessionID;
                    if (string.IsNullOrEmpty(msgSessionIDNotNullOrEmpty))
                    {
                        msgSessionIDNotNullOrEmpty = MsgSessionId;
                    }

                    // Opens the SessionCollect scope whose set UpdateItemCopy reads with Contains
                    // and fills with Add.
                    using (SessionCollect<string>.Init(msgSessionIDNotNullOrEmpty))
                    {
                        res = UpdateItemCopy(att.ProjectItem, msgSessionIDNotNullOrEmpty);
                    }
                }
                else
                {
                    res = !string.IsNullOrEmpty(att.ProjectItem.GetLocalPath(true));
                }

                if (!res)
                {
                    Ump.Provider.WriteWarning(LocalizedStrings.CannotUpdateTheDocument + @" " + att.Name);
                    return null;
                }

                return att;
            }
        }

        /// <summary>
        /// Updates project item synchronization status. Updates copy in Mapped folder (updates prime items)
        /// </summary>
        /// <param name="pi"></param>
        /// <param name="msgSessionID"></param>
        /// <returns></returns>
        private bool UpdateItemCopy(ProjectItem pi, string msgSessionID)
        {
            // A repository id that was already handled counts as success, which stops the
            // recursion when mapped items reference each other.
            if (SessionCollect<string>.Contains(msgSessionID, pi.Document.RepositoryId))
            {
                return true;
            }

            bool _;
            // The out flag from GetMappedPath is the result. The id is recorded before recursing,
            // so a back-reference stops at the check above.
            _ph.ProjectDocument.GetMappedPath(pi, true, out _);
            SessionCollect<string>.Add(msgSessionID, pi.Document.RepositoryId);
            // The recursion's result is discarded, so the return value reflects only this item.
            UpdateReferencedItemsCopies(pi, msgSessionID);
            return _;
        }

        /// <summary>
        /// If MTest.dgn references an attachment, that is mapped into RS, update that RS attachment to eliminate orphan attachment
        /// </summary>
        /// <param name="pi"></param>
        /// <param name="msgSessionID"></param>
        /// <returns></returns>
        private bool UpdateReferencedItemsCopies(ProjectItem pi, string msgSessionID)
        {
            // Returns true when any referenced copy updates. It returns false when there is no
            // matching mapped item or it has no attachments with items.
            var res = false;
            ProjectItem mappedPi = null;
            var mappedItems = _ph.ProjectDocument.Project.ItemsFlat.Where(i => i.ParentFolder != null && i.ParentFolder.FolderRole == FolderRole.Mapped);
            // PW-mapped items are matched by repository id and locally mapped ones by repository
            // path. Any other item has no mapped match.
            if (pi.IsPwMapped)
            {
                mappedPi = mappedItems.FirstOrDefault(i => i.Document.RepositoryId == pi.Document.RepositoryId);
            }
            else if (pi.IsLocallyMapped)
            {
                mappedPi = mappedItems.FirstOrDefault(i => i.Document.RepositoryPath == pi.Document.RepositoryPath);
            }

            if (mappedPi != null)
            {
                // Each attachment that has a project item is refreshed under the same session id,
                // so shared references are handled once.
                foreach (var att in mappedPi.Attachments)
                {
                    if (att.ProjectItem == null) continue;
                    res |= UpdateItemCopy(att.ProjectItem, msgSessionID);
                }
            }

            return res;
        }
    }
}
