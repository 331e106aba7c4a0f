using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Browsers;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
    /// <summary>
    /// Represents node connecting with NamedWithAttachments(attachments group) object
    /// </summary>
    public sealed class AttachmentsNodeVm : AttachmentBaseNodeVm
    {
        /// <summary>
        /// Gets or sets attachments group connected with node
        /// </summary>
        internal NamedWithAttachments AttachmentSource { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="AttachmentsNodeVm"/> class
        /// </summary>
        /// <param name="parent"> Node's parent </param>
        /// <param name="obj"> Attachments group connected with node</param>
        /// <param name="ph"> IProjectHolder </param>
        public AttachmentsNodeVm( BaseTreeNodeWithCommandsVm parent, NamedWithAttachments obj, IProjectHolder ph )
            : base( parent, null, ph )
        {
            Image = "/PwdiProjectPresentation;component/Images/references.png";
            AttachmentSource = obj;
            UpdateContextMenu();
        }

        /// <summary>
        /// Gets or sets name of node. Doesn't change: references returns allways
        /// </summary>
        public override string Name
        {
            get { return LocalizedStrings.AttachmentsNodeVm_Name_References; }
            set { }
        }

        /// <summary>
        /// Gets type of node object
        /// </summary>
        public override string ObjectType
        {
            get { return "Attachments"; }
        }

        /// <summary>
        /// Updates context menu items of node
        /// </summary>
        protected override void UpdateContextMenu()
        {
            _contextMenuItems = new List<ContextMenuItem>();

            // create command "ReloadAll" for context menu
            _contextMenuItems.Add( new ContextMenuItem()
            {
                Name = LocalizedStrings.AttachmentsNodeVm_UpdateContextMenu_Reload_all, 
                Parameter = AttachmentSource,
                ItemCommand = new ObservableCommand( ReloadAllAttachmentsCmdCanExecute, ReloadAllAttachmentsCmdExecute, AttachmentSource, CommandId.ReloadAll )
            } );

            // create command "ManageVersions" for context menu
            if( ManageVersionsCmdCanExecute( null ) )
            {
                _contextMenuItems.Add( new ContextMenuItem() 
                { 
                    Name = LocalizedStrings.AttachmentsNodeVm_UpdateContextMenu_Manage_Link_Versions___, 
                    Parameter = AttachmentSource, 
                    ItemCommand = new ObservableCommand( ManageVersionsCmdCanExecute, ManageVersionsCmdExecute, AttachmentSource, CommandId.ManageLinksVersions ) 
                }
                );
            }

            // create command "Attach" for context menu
            if (!(AttachmentSource is ProjectItem) && !(parent.Object is ProjectItem))
            {
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.AttachmentsNodeVm_UpdateContextMenu_Attach___,
                    Parameter = AttachmentSource,
                    ItemCommand = new ObservableCommand(AttachCmdCanExecute, AttachCmdExecute, AttachmentSource, CommandId.Unknown),
                });
            }

            base.UpdateContextMenu();
        }

        /// <summary>
        /// Gets collection with all attachments
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if( _children == null )
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>( AttachmentSource.Attachments.Select( a => new AttachmentNodeVm( this, a, _ph ) ) );
                }

                return _children;
            }
        }

        /// <summary>
        /// Updates references of all children
        /// </summary>
        /// <param name="actualObjects">Collection contains references of all actual objects</param>
        public override void UpdateChildren( Dictionary<System.Guid, NamedObject> actualObjects )
        {
            if (AttachmentSource == null)
            {
                return;
            }

            // Update parent reference
            NamedObject actual;
            if( actualObjects.TryGetValue( AttachmentSource.Id, out actual ) )
            {
                AttachmentSource = actual as NamedWithAttachments;
            }
        }

        /// <summary>
        /// Executes manage versions command
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        public void ManageVersionsCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            using (ProjectLocker locker = new ProjectLocker(_ph.ProjectDocument))
            {
                if (locker.Locked)
                {
                    // Update folders that are affected by attachments
                    List<ProjectFolder> affectedFolders =
                        AttachmentSource.Attachments.Where(a => a.ProjectItem != null && a.ProjectItem.ParentFolder != null).
                        Select(a => a.ProjectItem.ParentFolder).Distinct().ToList();
                    affectedFolders.ForEach(l => this._ph.ProjectDocument.SyncFolder(l, false));
                    affectedFolders.ForEach(l => this._ph.ProjectBrowserViewModel.Update(l));

                    // Manage Link Versions
                    Links.ManageLinksVm manageLinksVm = new Links.ManageLinksVm(AttachmentSource as ProjectItem);
                    if (manageLinksVm.LinkVersions.Count == 0)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AttachmentsNodeVm_ManageVersionsCmdExecute_There_is_no_available_versions, LocalizedStrings.RefVersionsManager, MessageBoxButton.OK, MessageBoxImage.Hand);
                        UpdateContextMenu();
                        return;
                    }

                    Links.ManageLinks window = new Links.ManageLinks() { ManageLinksVm = manageLinksVm};
                    if (true == window.ShowDialog())
                    {
                        if (manageLinksVm.ApplyChanges(_ph, false))
                        {
                            _children = null;
                            manageLinksVm.AffectedLocations.ForEach(l => this._ph.ProjectBrowserViewModel.Update(l));
                            manageLinksVm.AffectedMasters.ForEach(m => this._ph.ProjectBrowserViewModel.Update(m));
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                        }

                        locker.NeedUpdate = true;
                    }
                }
                else
                {
                    Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project, LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment, MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
        }

        /// <summary>
        /// Determines whether manage versions command can be executed
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        /// <returns>True if the command can be executed, else - false</returns>
        public bool ManageVersionsCmdCanExecute(object parameter)
        {
            if (AttachmentSource != null && AttachmentSource is ProjectItem)
            {
                return AttachmentSource.Attachments.Any(at => at.ProjectItem != null && at.ProjectItem.GetOtherVersions().Any());
            }

            return false;
        }

        /// <summary>
        /// Executes reload all command
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        public void ReloadAllAttachmentsCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                // Collect new attachments to replace them
                List<Attachment> replaceAttachments = new List<Attachment>();
                Attachment attachment = null;

                // Collect not updated attachments to display error
                List<string> notUpdatedAttachments = new List<string>();

                using (SessionCollect<string>.Init(MsgSessionId))
                using (Ump.Provider.InitMsgSession(MsgSessionId))
                {
                    // Recreate all attachments
                    foreach (Attachment attach in AttachmentSource.Attachments)
                    {
                        if (attach != null)
                        {
                            attachment = ReloadAttachment(attach, MsgSessionId, true);

                            if (attachment != null)
                            {
                                replaceAttachments.Add(attachment);
                            }
                            else
                            {
                                replaceAttachments.Add(attach);
                                notUpdatedAttachments.Add(attach.TargetName);
                            }
                        }
                    }
                }

                // Replace with new attachments with same ID
                replaceAttachments.ForEach( at => AttachmentSource.Attachments.Remove(AttachmentSource.Attachments.FirstOrDefault(asat=>asat.AttachmentId == at.AttachmentId)));
                replaceAttachments.ForEach( at => AttachmentSource.Attachments.Add(at));

                InvalidateChildren();
                UpdateContextMenu();
                UpdateContextMenuCommandParameter();

                // Show errors message
                if (notUpdatedAttachments.Any())
                {
                    Ump.Provider.MsgBox(LocalizedStrings.CannotUpdateTheDocument, notUpdatedAttachments, LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Reload_Reference, MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
        }

        /// <summary>
        /// Determines whether reload all command can be executed
        /// </summary>
        /// <param name="parameter">Command parameter</param>
        /// <returns>True if the command can be executed, else - false</returns>
        public bool ReloadAllAttachmentsCmdCanExecute(object parameter)
        {
            return AttachmentSource != null && !(AttachmentSource is ProjectItem);
        }

        /// <summary>
        /// Executes attach command
        /// </summary>
        /// <param name="parameter">Command parameter</param>
        public void AttachCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            using (var folderLocker = new ProjectLocker(_ph.ProjectDocument))
            {
                if (folderLocker.Locked)
                {
                    var projItemsBrowser = new ProjectItemsBrowser
                    {
                        Title = LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Select_item_to_attach,
                        BrowserVm = new BrowserVm { Project = _ph.ProjectDocument.Project, ShowProjectItems = true, OnlyMappedAllowed = true, OnlyItemsSelectable = true }
                    };

                    if( projItemsBrowser.ShowDialog() == true )
                    {
                        ProjectItem projItem = projItemsBrowser.SelectedItem as ProjectItem;
                        if( projItem != null )
                        {
                            var attachment = new Attachment { ProjectItem = projItem, AttachmentType = projItem.Type, MasterObject = AttachmentSource };
                            attachment.Name = projItem.Name;

                            var attachEditorWindow = new AttachmentEditorWindow(_ph)
                            {
                                Title = LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Create_attachment,
                                DataContext = new AttachmentVm(attachment)
                            };

                            if( attachEditorWindow.ShowDialog() == true )
                            {
                                AttachmentSource.Attachments.Add( attachment );
                                folderLocker.NeedUpdate = true;
                                _children = null;

                                OnPropertyChanged( PropertySupport.ExtractPropertyName( () => Children ) );
                            }
                        }
                    }
                }
                else
                {
                    Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project, LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Attach, MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
        }

        /// <summary>
        /// Determines whether attach command can be executed
        /// </summary>
        /// <param name="parameter"> Command parameter</param>
        /// <returns>True if command can be executed, else - false</returns>
        public bool AttachCmdCanExecute( object parameter )
        {
            return AttachmentSource != null && !(AttachmentSource is ProjectItem);
        }

        /// <summary>
        /// Updates command parameters for context menu items
        /// </summary>
        private void UpdateContextMenuCommandParameter()
        {
            foreach (var menuItem in _contextMenuItems)
            {
                if (!menuItem.IsSeparator)
                {
                    menuItem.ItemCommand.Paramater = AttachmentSource;
                    menuItem.Parameter = AttachmentSource;
                    menuItem.ItemCommand.RaiseCanExecuteChanged();
                }
            }
        }
        
        /// <summary>
        /// Updates references after project has been Reloaded
        /// </summary>
        /// <param name="sender">Project</param>
        /// <param name="e">Event arguments</param>
        protected override void Project_ProjectReloaded(object sender, global::SolriLia.ProjectReloadedEventArgs e)
        {
            // Update attachments group reference
            NamedObject actual;
            if( AttachmentSource != null && e.Objects.TryGetValue( AttachmentSource.Id, out actual ) )
            {
                AttachmentSource = actual as NamedWithAttachments;
            }

            UpdateContextMenuCommandParameter();
        }
    }
}
