/*
 * A tree node for one attachment in the project browser, with its context-menu commands and a
 * thumbnail preview. The constructor points Object at the attachment's project item, sets one
 * repository flag from the document's repository type, and then builds the context menu, whose
 * entries depend on those flags. Detach and Properties both lock the project through a
 * ProjectLocker. They then change the parent node's AttachmentSource and raise a current-object
 * update through the project holder. Reload swaps in a fresh Attachment and rebuilds the menu and
 * flags, while Preview reads the thumbnail once and caches it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using PwdiProject;
using PwdiProjectPresentation.Editors;


using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;

namespace PwdiProjectPresentation.NodeViewModels
{
    public class AttachmentNodeVm : AttachmentBaseNodeVm
    {
        /// <summary>
        /// Cached thumbnail, filled on the first Preview read that finds a local file; while it
        /// stays null, later reads try again.
        /// </summary>
        private BitmapSource _preview;

        public Attachment Attachment { get; set; }

        /// <summary>
        /// Null when the parent is not an AttachmentsNodeVm; EditorDialog and DetachCmdExecute use
        /// it without a null check.
        /// </summary>
        private AttachmentsNodeVm Parent
        {
            get { return _parent as AttachmentsNodeVm; }
        }

        /// <summary>
        /// Null goes to the base as the object, then Object is set to the project item. The flags
        /// must be set before UpdateContextMenu, because the menu reads IsPwMapped, IsLocalMapped
        /// and IsProjectShareMapped.
        /// </summary>
        public AttachmentNodeVm(BaseTreeNodeWithCommandsVm parent, Attachment attachment, IProjectHolder ph)
            : base(parent, null, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/attachment.png";
            Attachment = attachment;
            Object = attachment.ProjectItem;
            UpdateItemPResentation();
            UpdateContextMenu();
        }

        /// <summary>
        /// Reads the project item's own mapping flags, not the node's flags, so a locally mapped
        /// item can show the menu entry while the command stays disabled.
        /// </summary>
        public bool ShowInExplorerCmdCanExecute(object parameter)
        {
            return Attachment.ProjectItem.IsPwMapped || Attachment.ProjectItem.IsProjectShareMapped;
        }

        public void ShowInExplorerCmdExecute(object parameter)
        {
            try
            {
                // Branches on repository type: content server opens the document moniker, but only
                // when one is found. Project share opens a portal URL and local selects the file
                // in Explorer. Any other type starts the repository path directly.
                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.ContentServer)
                {
                    var path = Dms.Dms.Provider.DocumentInfo.GetMoniker(Attachment.ProjectItem.Document.RepositoryId);

                    if (path != null)
                    {
                        Process.Start(path);
                    }
                }

                else if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
                {
                    // The folder id is the parent folder's mapped repository folder when there is
                    // one, otherwise the document's parent repository id.
                    var path = ProjectShareAPI.GetPortalFileUrl(Attachment.ProjectItem.ParentFolder.Project.ConnectProjectId, Attachment.ProjectItem.ParentFolder.MappedRepositoryFolder != null ? Attachment.ProjectItem.ParentFolder.MappedRepositoryFolder.RepositoryId : Attachment.ProjectItem.Document.ParentRepositoryId, Attachment.ProjectItem.Document.RepositoryId);
                    System.Diagnostics.Process.Start(path);
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.Local)
                {
                    // The path is wrapped in quotes so spaces survive. For C:\a b\x.dwg the
                    // argument is: /select, "C:\a b\x.dwg".
                    var param = @"/select, " + "\"" +
                                Attachment.ProjectItem.Document.RepositoryPath + "\"";
                    System.Diagnostics.Process.Start("explorer.exe", param);
                }
                else
                {
                    Process.Start(Attachment.ProjectItem.Document.RepositoryPath);
                }
            }
            catch
            {
                // Any exception from any branch, including a failed Process.Start, ends in this
                // single error box and is not rethrown.
                Ump.Provider.MsgBox(LocalizedStrings.CannotOpenLocation, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Checks repository types in order and returns after the first match, so at most one flag
        /// is set per call. Nothing is set when the item or its document is null, and no flag is
        /// ever set back to false here.
        /// </summary>
        private void UpdateItemPResentation()
        {
            if (Attachment.ProjectItem != null && Attachment.ProjectItem.Document != null)
            {
                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.ContentServer)
                {
                    IsPwMapped = true;
                    return;
                }

                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.Local)
                {
                    IsLocalMapped = true;
                    return;
                }

                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.PW)
                {
                    IsRsMapped = true;
                    return;

                }

                if (Attachment.ProjectItem.Document.Repository.RepositoryType ==
                         RepositoryType.Bim360Team)
                {
                    IsA360Mapped = true;
                    return;
                }

                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
                {
                    IsProjectShareMapped = true;
                }



            }
        }

        private bool HasVersionName
        {
            get { return Attachment.ProjectItem != null && !string.IsNullOrEmpty(Attachment.ProjectItem.VersionUI); }
        }

        private bool IsVersion
        {
            get { return Attachment.ProjectItem != null && Attachment.ProjectItem.IsVersion == true; }
        }

        /// <summary>
        /// Example: Attachment.Name "Plan" with VersionUI "B" and Version "#2" gives "Plan (B)".
        /// With Version "#0" it gives "Plan (" plus the localized Initial text plus ")". Without a
        /// VersionUI it is just "Plan".
        /// </summary>
        public override string Name
        {
            get
            {
                if (HasVersionName)
                {
                    if (Attachment.ProjectItem.Version != "#0")
                    {
                        return Attachment.Name + " (" + Attachment.ProjectItem.VersionUI + ")";
                    }
                    return Attachment.Name + " (" + LocalizedStrings.Initial + ")";
                }

                return Attachment.Name;

            }
            // The setter ignores assignments, so the displayed name always comes from Attachment.
            set
            {

            }
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Attachments are leaves in the tree, so there is no child collection.
                return null;
            }
        }

        /// <summary>
        /// Rebuilds the whole list each call. The order is Open or Open as Read Only, then an
        /// optional separator with Show in Explorer, Reload, Detach when allowed, observer-supplied
        /// items, and Properties last. It then raises ContextMenuItems so bindings pick up the new
        /// list.
        /// </summary>
        protected override void UpdateContextMenu()
        {
            _contextMenuItems = new List<ContextMenuItem>();

            // Project share items and version items only get the read-only open command.
            if (IsProjectShareMapped || IsVersion)
            {
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Open_as_Read_Only, Parameter = Attachment, ItemCommand = new ObservableCommand(OpenCmdCanExecute, OpenCmdExecute, Object, CommandId.OpenReadOnly) });
            }
            else
            {
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Open, Parameter = Attachment, ItemCommand = new ObservableCommand(OpenCmdCanExecute, OpenCmdExecute, Object, CommandId.Open) });
            }




            if (IsPwMapped || IsProjectShareMapped || IsLocalMapped)
            {
                _contextMenuItems.Add(ContextMenuItem.Separator);
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Show_in_explorer, Parameter = Object, ItemCommand = new ObservableCommand(ShowInExplorerCmdCanExecute, ShowInExplorerCmdExecute, Object, CommandId.ShowInExplorer) });
            }

            _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Reload, Parameter = Attachment, ItemCommand = new ObservableCommand(ReloadCmdCanExecute, ReloadCmdExecute, Object, CommandId.Reload) });

            // Same rule as DetachCmdCanExecute: attachments whose master object is a ProjectItem
            // cannot be detached.
            if (Attachment == null || !(Attachment.MasterObject is ProjectItem))
            {
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Detach, Parameter = Attachment, ItemCommand = new ObservableCommand(DetachCmdCanExecute, DetachCmdExecute, Object, CommandId.Delete) });
            }

            if (ObservableCommand.Observer != null)
            {
                // Extra items from the static observer hook are added before Properties, so
                // Properties stays the last entry.
                ObservableCommand.Observer.AddCustomItemsToMenu(Attachment, _contextMenuItems);
            }

            _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Properties___, Parameter = Attachment, ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Rename) });
            OnPropertyChanged(() => ContextMenuItems);
        }

        protected override Window EditorDialog
        {
            get
            {
                // A new window is built on every read. Its view model wraps the attachment found
                // by Id in the parent's source, not this node's reference, and FirstOrDefault
                // yields null if that Id is no longer present.
                return new AttachmentEditorWindow(_ph) { Title = LocalizedStrings.AttachmentNodeVm_EditorDialog_Attachment_Properties, DataContext = new AttachmentVm(Parent.AttachmentSource.Attachments.FirstOrDefault(a => a.Id == Attachment.Id)) };
            }
        }

        /// <summary>
        /// Stops with an error when the project cannot be locked. It returns silently when the
        /// attachment Id is gone from the parent's source, and removes only after the user
        /// confirms.
        /// </summary>
        public void DetachCmdExecute(object parameter)
        {
            using (var scope = new ScopesLogger())
            {
                using (var locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    //lock the project
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project, LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Detach, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    var attachment = Parent.AttachmentSource.Attachments.FirstOrDefault(a => a.Id == Attachment.Id);

                    if (attachment == null)
                    {
                        return;
                    }

                    if (Ump.Provider.MsgBox(String.Format(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Do_you_want_to_detach_, attachment.Name), LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Detach,
                        MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        // NeedUpdate is set only on Yes, so a declined confirmation leaves the
                        // locker unflagged.
                        locker.NeedUpdate = true;
                        Parent.AttachmentSource.Attachments.Remove(attachment);
                        _ph.RaiseCurrentObjectUpdated(null);
                        if (_parent != null)
                        {
                            // Clears the parent's cached child collection and raises Children on
                            // it, so bindings read the children again without this node.
                            _parent._children = null;
                            _parent.OnPropertyChanged(() => Children);
                        }
                    }
                }
            }
        }

        public virtual bool DetachCmdCanExecute(object parameter)
        {
            return Attachment != null && !(Attachment.MasterObject is ProjectItem);
        }

        /// <summary>
        /// Lazily loads a 256 by 256 thumbnail from the item's local path, passing false to
        /// GetLocalPath. It only does so when the path is non-empty and the file exists, and
        /// returns null otherwise.
        /// </summary>
        public BitmapSource Preview
        {
            get
            {
                if (_preview == null && Attachment.ProjectItem?.Document != null)
                {
                    var path = Attachment.ProjectItem.GetLocalPath(false);
                    if (!String.IsNullOrEmpty(path) && File.Exists(path))
                    {
                        _preview = ThumbnailExtractor.GetThumbnail(path, 256, 256, ThumbnailOptions.ThumbnailOnly);

                        if (_preview != null)
                        {
                            // A frozen BitmapSource is immutable and can be used from threads
                            // other than the one that created it.
                            _preview.Freeze();
                        }
                    }
                }
                return _preview;
            }
        }

        /// <summary>
        /// Locks the project and shows the attachment editor modally; nothing changes unless the
        /// dialog returns true.
        /// </summary>
        public override void RenameCmdExecute(object parameter)
        {
            using (var scope = new ScopesLogger())
            {
                using (var locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    //lock the project
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project, LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // Cast with as: EditorDialog here always returns an AttachmentEditorWindow, so
                    // the result is not checked for null.
                    var editor = EditorDialog as AttachmentEditorWindow;
                    if (editor.ShowDialog() == true)
                    {
                        locker.NeedUpdate = true;

                        // The edited attachment from the editor's view model replaces this node's
                        // Attachment before the update is raised, so listeners see the new object.
                        Attachment = editor.AttachmentVm.Attachment;
                        
                        _ph.RaiseCurrentObjectUpdated(Attachment);

                        Name = Attachment != null ? Attachment.Name : "";
                        OnPropertyChanged(() => Name);
                        UpdateContextMenu();

                        // A changed version refreshes the browser at the selected version's parent
                        // folder.
                        if (editor.AttachmentVm.VersionChanged)
                        {
                            _ph.ProjectBrowserViewModel.Update(editor.AttachmentVm.SelectedVersion.ParentFolder);
                        }
                    }
                }
            }
        }

        public override bool RenameCmdCanExecute(object parameter)
        {
            return Attachment != null;
        }

        /// <summary>
        /// ReloadAttachment is given an empty string and true. On a null result an error is shown
        /// and the current Attachment is kept; otherwise the menu and flags are rebuilt for the new
        /// one.
        /// </summary>
        public void ReloadCmdExecute(object parameter)
        {
            var reloaded = ReloadAttachment(Attachment, "", true);
            if (reloaded == null)
            {
                Ump.Provider.MsgBox(LocalizedStrings.CannotUpdateTheDocument, LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Reload_Reference, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            Attachment = reloaded;
            UpdateContextMenu();
            UpdateItemPResentation();
        }

        public bool ReloadCmdCanExecute(object parameter)
        {
            return Attachment != null;
        }

        /// <summary>
        /// Opening does nothing in this class, even though OpenCmdCanExecute always returns true.
        /// </summary>
        public void OpenCmdExecute(object parameter)
        {
        }

        public bool OpenCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Runtime class name of the attachment, or null when there is none.
        /// </summary>
        public override string ObjectType
        {
            get
            {
                if (Attachment == null)
                {
                    return null;
                }

                return Attachment.GetType().Name;
            }
        }
    }
}
