/*
 * Presents a single attachment as a leaf node in a tree. The node shows the attachment's name with
 * a version suffix and a lazily built thumbnail. Repository-type flags are set from the
 * attachment's project item at construction and after reload, and the context menu is built from
 * those flags. Detach and Properties take a ProjectLocker and act on the attachment found by Id in
 * the parent's AttachmentSource, while Reload delegates to ReloadAttachment from the base class.
 * Commands target Object, which is the attachment's project item.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media.Imaging;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;

namespace PwdiProjectPresentation.NodeViewModels
{
    /// <summary>
    /// ViewModel that contains functionality for managing one attachment
    /// </summary>
    public sealed class AttachmentNodeVm : AttachmentBaseNodeVm
    {
        /// <summary>
        /// Attachment for this Node
        /// </summary>
        public Attachment Attachment { get; set; }

        /// <summary>
        /// Parent of this Node
        /// </summary>
        private AttachmentsNodeVm Parent
        {
            // Null when the parent node is not an AttachmentsNodeVm. EditorDialog and
            // DetachCmdExecute dereference it.
            get { return _parent as AttachmentsNodeVm; }
        }

        /// <summary>
        /// The attachment must not be null, since its ProjectItem is read here. The repository
        /// flags are set before the menu is built because the menu reads them.
        /// </summary>
        public AttachmentNodeVm(BaseTreeNodeWithCommandsVm parent, Attachment attachment, IProjectHolder ph) :
            base(parent, null, ph)
        {
            Image = @"/PwdiProjectPresentation;component/Images/attachment.png";
            Attachment = attachment;
            Object = attachment.ProjectItem;
            UpdateItemPResentation();
            UpdateContextMenu();
        }

        /// <summary>
        /// Combines flags on the project item with the node's own IsLocalMapped flag.
        /// </summary>
        public bool ShowInExplorerCmdCanExecute(object parameter)
            => Attachment.ProjectItem.IsPwMapped || Attachment.ProjectItem.IsProjectShareMapped || IsLocalMapped;

        public void ShowInExplorerCmdExecute(object parameter)
        {
            try
            {
                // PW documents open their moniker through the shell, if one is returned. Any
                // exception from the branches below leads to the error box in the catch.
                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.PW)
                {
                    var url = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetMoniker(Attachment.ProjectItem.Document.RepositoryId);
                    if (url != null)
                    {
                        Process.Start(url);
                    }

                    return;
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType ==
                         RepositoryType.ProjectShare)
                {
                    // The portal link uses the mapped repository folder's id when the parent
                    // folder is mapped, and otherwise the document's parent repository id.
                    Process.Start(ProjectShareAPI.GetPortalFileUrl(Attachment.ProjectItem.ParentFolder.Project.ConnectProjectId, 
                        Attachment.ProjectItem.ParentFolder.MappedRepositoryFolder != null 
                            ? Attachment.ProjectItem.ParentFolder.MappedRepositoryFolder.RepositoryId 
                            : Attachment.ProjectItem.Document.ParentRepositoryId, 
                        Attachment.ProjectItem.Document.RepositoryId));
                    return;
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.Local)
                {
                    // The path is quoted so that explorer's /select argument works with paths that
                    // contain spaces.
                    var explorerArg = "/select, \"" + Attachment.ProjectItem.Document.RepositoryPath + "\"";
                    Process.Start("explorer.exe", explorerArg);
                    return;
                }

                // For any other repository type, the repository path itself is handed to the
                // shell.
                Process.Start(Attachment.ProjectItem.Document.RepositoryPath);
            }
            catch
            {
                Ump.Provider.MsgBox(LocalizedStrings.CannotOpenLocation, LocalizedStrings.Error, MessageBoxButton.OK,
                    MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Updates synchrnonisation state presenattion
        /// </summary>
        private void UpdateItemPResentation()
        {
            // Only the first matching repository type sets its flag; a missing item or document
            // leaves every flag as it was.
            if (Attachment.ProjectItem != null && Attachment.ProjectItem.Document != null)
            {
                if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.PW)
                {
                    IsPwMapped = true;
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.Local)
                {
                    IsLocalMapped = true;
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.RevitServer)
                {
                    IsRsMapped = true;
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType == RepositoryType.A360)
                {
                    IsA360Mapped = true;
                }
                else if (Attachment.ProjectItem.Document.Repository.RepositoryType ==
                         RepositoryType.ProjectShare)
                {
                    IsProjectShareMapped = true;
                }
            }
        }

        /// <summary>
        /// Both properties treat a missing project item as false.
        /// </summary>
        private bool HasVersionName => Attachment.ProjectItem != null && !string.IsNullOrEmpty(Attachment.ProjectItem.VersionUI);

        private bool IsVersion => Attachment.ProjectItem != null && Attachment.ProjectItem.IsVersion == true;

        public override string Name
        {
            get
            {
                if (HasVersionName)
                {
                    // Version "#0" is shown as the localized initial label. For example, name
                    // "A.dgn" with VersionUI "2" gives "A.dgn (2)", and at "#0" it gives "A.dgn
                    // (Initial)".
                    if (Attachment.ProjectItem.Version != @"#0")
                    {
                        return Attachment.Name + @" (" + Attachment.ProjectItem.VersionUI + @")";
                    }
                    else
                    {
                        return Attachment.Name + @" (" + LocalizedStrings.Initial + @")";
                    }
                }
                else
                {
                    return Attachment.Name;
                }
            }
            // Assignments are ignored; the name is always derived from the attachment and its
            // version.
            set { }
        }

        /// <summary>
        /// An attachment node never has children.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children => null;

        /// <summary>
        /// The menu is always rebuilt in this order: Open or read-only Open, an optional separator
        /// with Show in explorer, Reload, an optional Detach, custom observer items, then
        /// Properties.
        /// </summary>
        protected override void UpdateContextMenu()
        {
            _contextMenuItems = new List<ContextMenuItem>();
            // ProjectShare-mapped items and version items get only the read-only open command.
            if (IsProjectShareMapped || IsVersion)
            {
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Open_as_Read_Only,
                    Parameter = Attachment,
                    ItemCommand = new ObservableCommand(OpenCmdCanExecute, OpenCmdExecute,
                        Object, CommandId.OpenReadOnly)
                });
            }
            else
            {
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Open,
                    Parameter = Attachment,
                    ItemCommand = new ObservableCommand(OpenCmdCanExecute, OpenCmdExecute,
                        Object, CommandId.Open)
                });
            }

            if (IsPwMapped || IsProjectShareMapped || IsLocalMapped)
            {
                _contextMenuItems.Add(ContextMenuItem.Separator);
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Show_in_explorer,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(ShowInExplorerCmdCanExecute, ShowInExplorerCmdExecute,
                        Object, CommandId.ShowInExplorer)
                });
            }

            _contextMenuItems.Add(new ContextMenuItem()
            {
                Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Reload,
                Parameter = Attachment,
                ItemCommand = new ObservableCommand(ReloadCmdCanExecute, ReloadCmdExecute,
                    Object, CommandId.Reload)
            });

            // Detach is offered only when the master object is not a project item, which matches
            // DetachCmdCanExecute.
            if (Attachment == null || !(Attachment.MasterObject is ProjectItem))
            {
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Detach,
                    Parameter = Attachment,
                    ItemCommand = new ObservableCommand(DetachCmdCanExecute, DetachCmdExecute,
                        Object, CommandId.Delete)
                });
            }

            // Custom items from the observer are added before Properties, so Properties stays
            // last.
            if (ObservableCommand.Observer != null)
                ObservableCommand.Observer.AddCustomItemsToMenu(Attachment, _contextMenuItems);

            _contextMenuItems.Add(new ContextMenuItem()
            {
                Name = LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Properties___,
                Parameter = Attachment,
                ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute,
                    Object, CommandId.Rename)
            });
            // Notifies bindings that the menu list was replaced.
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
        }

        /// <summary>
        /// Each access creates a new window. Its view model wraps the parent's copy of the
        /// attachment, found by Id, which is null when no such copy exists.
        /// </summary>
        protected override Window EditorDialog => new AttachmentEditorWindow(_ph)
        {
            Title = LocalizedStrings.AttachmentNodeVm_EditorDialog_Attachment_Properties,
            DataContext = new AttachmentVm(Parent.AttachmentSource.Attachments
                .FirstOrDefault(a => a.Id == Attachment.Id))
        };

        /// <summary>
        /// Delete attachment from IWorkSet
        /// </summary>
        /// <param name="parameter"></param>
        public void DetachCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (var pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                            LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Detach, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // The command works on the parent's copy of the attachment, found by Id, not
                    // on this node's object.
                    var selectedAttachment = Parent.AttachmentSource.Attachments.FirstOrDefault(a => a.Id == Attachment.Id);

                    if (selectedAttachment == null)
                        return;

                    if (Ump.Provider.MsgBox(
                            string.Format(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Do_you_want_to_detach_, selectedAttachment.Name),
                            LocalizedStrings.AttachmentNodeVm_UpdateContextMenu_Detach,
                            MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        // The project is flagged for update only after the user confirms.
                        pl.NeedUpdate = true;
                        Parent.AttachmentSource.Attachments.Remove(selectedAttachment);
                        _ph.RaiseCurrentObjectUpdated(null);

                        //update whole project
                        if (_parent != null)
                        {
                            // Clearing the parent's child cache and raising Children makes the
                            // parent rebuild its list without this node.
                            _parent._children = null;
                            _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                        }
                    }
                }
            }
        }

        public bool DetachCmdCanExecute(object parameter) =>
            Attachment != null && !(Attachment.MasterObject is ProjectItem);

        /// <summary>
        /// Image to display
        /// </summary>
        public BitmapSource Preview
        {
            get
            {
                // The thumbnail is built once and cached, and only when a local file exists. If
                // extraction returns null, it is tried again on the next read.
                if (_preview == null && Attachment.ProjectItem != null && Attachment.ProjectItem.Document != null)
                {
                    // preview local version
                    var path = Attachment.ProjectItem.GetLocalPath(false);
                    if (!string.IsNullOrEmpty(path) && System.IO.File.Exists(path))
                    {
                        _preview = ThumbnailExtractor.GetThumbnail(path, 256, 256, ThumbnailOptions.ThumbnailOnly);
                        if (_preview != null)
                        {
                            // Freezing makes the bitmap read-only, so WPF can use it from other
                            // threads.
                            _preview.Freeze();
                        }
                    }
                }

                return _preview;
            }
        }

        private BitmapSource _preview;

        public override void RenameCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                using (var pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                            LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // A dialog result of null is treated as cancel.
                    var dialog = EditorDialog as AttachmentEditorWindow;
                    if (dialog.ShowDialog() ?? false)
                    {
                        pl.NeedUpdate = true;
                        // The node takes the attachment edited by the dialog and then refreshes
                        // its name and menu from it.
                        Attachment = dialog.AttachmentVm.Attachment;
                        _ph.RaiseCurrentObjectUpdated(Attachment);
                        Name = Attachment != null ? Attachment.Name : @"";
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Name));
                        UpdateContextMenu();
                        // When the version changes, the selected version's folder is refreshed and
                        // the cached thumbnail is cleared so the next read of Preview extracts it
                        // again.
                        if (dialog.AttachmentVm.VersionChanged)
                        {
                            _ph.ProjectBrowserViewModel.Update(dialog.AttachmentVm.SelectedVersion.ParentFolder);
                            _preview = null;
                        }
                    }
                }
            }
        }

        public override bool RenameCmdCanExecute(object parameter) => Attachment != null;

        public void ReloadCmdExecute(object parameter)
        {
            // Uses the defaults: an empty session id, which falls back to MsgSessionId, and
            // swapping in the master item's attachment instance.
            var resAtt = ReloadAttachment(Attachment);
            if (resAtt == null)
            {
                Ump.Provider.MsgBox(
                    LocalizedStrings.CannotUpdateTheDocument, 
                    LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Reload_Reference, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // The node keeps whichever attachment instance ReloadAttachment returned.
            Attachment = resAtt;
            UpdateContextMenu();
            UpdateItemPResentation();
        }

        public bool ReloadCmdCanExecute(object parameter) => Attachment != null;

        public void OpenCmdExecute(object parameter)
        {
        }

        public bool OpenCmdCanExecute(object parameter) => true;

        public override string ObjectType
        {
            get
            {
                // Reports the runtime type name of the attachment, or null when there is none.
                if (Attachment == null)
                {
                    return null;
                }

                return Attachment.GetType().Name;
            }
        }
    }
}
