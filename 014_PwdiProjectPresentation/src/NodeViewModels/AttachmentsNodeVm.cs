/*
 * Shows the attachments of one NamedWithAttachments object as a tree node, and offers context-menu
 * commands to reload them all, manage link versions and attach a new project item. Child nodes are
 * built lazily from AttachmentSource.Attachments and cached in _children. Commands that change the
 * attachment list clear or invalidate that cache and raise a Children change so the tree rebuilds.
 * UpdateContextMenu picks which items appear from the type of the source and of the parent's
 * object, and each command carries AttachmentSource as its parameter. When the project reloads,
 * AttachmentSource is swapped for the fresh object with the same Id and the menu parameters are
 * rewritten. The manage and attach commands take a ProjectLocker first and give up with a message
 * if the lock fails.
 */
using System.Windows;

namespace PwdiProjectPresentation.NodeViewModels
{
   using System;
   using System.Collections.Generic;
   using System.Collections.ObjectModel;
   using System.Linq;
   using System.Windows;

   using PwdiProject;

   using PwdiProjectPresentation;
   using PwdiProjectPresentation.Browsers;
   using PwdiProjectPresentation.Editors;
   using PwdiProjectPresentation.Links;
   using PwdiProjectPresentation.Messages;

   /// <summary>
   /// The references node VM.
   /// </summary>
   public class AttachmentsNodeVm : AttachmentBaseNodeVm
   {
      #region Internal Properties

      /// <summary>
      /// The actualized reference holder.
      /// </summary>
      internal NamedWithAttachments AttachmentSource { get; set; }

      #endregion Internal Properties

      #region Public Properties

      /// <summary>
      /// The Constructor .
      /// </summary>
      /// <param name="parent">The parent.</param>
      /// <param name="obj">The Object.</param>
      /// <param name="ph">The ph.</param>
      public AttachmentsNodeVm(BaseTreeNodeWithCommandsVm parent, NamedWithAttachments obj, ProjectPresentation.IProjectHolder ph)
         : base(parent, null, ph)
      {
         this.Image = "/PwdiProjectPresentation;component/Images/references.png";
         // The base receives null as its object, so this node's data lives only in
         // AttachmentSource. It must be set before UpdateContextMenu runs, because the menu's
         // visibility checks read it and every command captures it as its parameter.
         this.AttachmentSource = obj;
         this.UpdateContextMenu();
      }

      /// <summary>
      /// Gets or Sets the name.
      /// </summary>
      public override string Name
      {
         // The name is always the fixed localized label, and the setter discards any assignment.
         get => LocalizedStrings.AttachmentsNodeVm_Name_References;
         set { }
      }

      /// <summary>
      /// Gets the object type.
      /// </summary>
      public override string ObjectType => "Attachments";

      #endregion Public Properties

      #region Protected Methods

      /// <summary>
      /// The update context menu.
      /// </summary>
      protected override void UpdateContextMenu()
      {
         // The list is rebuilt from scratch on each call, so calling this again (as the
         // manage-versions path does) replaces the items instead of duplicating them.
         this._contextMenuItems = new List<ContextMenuItem>();
         this._contextMenuItems.Add(
            new ContextMenuItem()
            {
               Name = LocalizedStrings.AttachmentsNodeVm_UpdateContextMenu_Reload_all,
               Parameter = this.AttachmentSource,
               ItemCommand = new ObservableCommand(
                  o => this.ReloadAllAttachmentsCmdCanExecute(o),
                  o => this.ReloadAllAttachmentsCmdExecute(o),
                  this.AttachmentSource,
                  CommandId.ReloadAll)
            });
         // The check runs only when the menu is built. The item appears only if the source is a
         // ProjectItem and at least one attachment's item has other versions, so the menu must be
         // rebuilt for this to change.
         if (this.ManageVersionsCmdCanExecute(null))
         {
            this._contextMenuItems.Add(
               new ContextMenuItem()
               {
                  Name = LocalizedStrings.AttachmentsNodeVm_UpdateContextMenu_Manage_Link_Versions___,
                  Parameter = this.AttachmentSource,
                  ItemCommand = new ObservableCommand(
                     o => this.ManageVersionsCmdCanExecute(o),
                     o => this.ManageVersionsCmdExecute(o),
                     this.AttachmentSource,
                     CommandId.ManageLinksVersions)
               });
         }
         // Attach is offered only when neither the source nor the parent node's object is a
         // ProjectItem.
         if (!(this.AttachmentSource is ProjectItem) && !(this.parent.Object is ProjectItem))
         {
            this._contextMenuItems.Add(
               new ContextMenuItem()
               {
                  Name = LocalizedStrings.AttachmentsNodeVm_UpdateContextMenu_Attach___,
                  Parameter = this.AttachmentSource,
                  ItemCommand = new ObservableCommand(
                     o => this.AttachCmdCanExecute(o),
                     o => this.AttachCmdExecute(o),
                     this.AttachmentSource,
                     CommandId.Unknown)
               });
         }
         // The base runs after this node's items are in the list.
         base.UpdateContextMenu();
      }

      #endregion Protected Methods

      /// <summary>
      /// The children.
      /// </summary>
      public override ObservableCollection<BaseTreeNodeVm> Children => _children ?? (_children = new ObservableCollection<BaseTreeNodeVm>(this.AttachmentSource.Attachments.Select(
         a =>
         {
            // Each attachment becomes an AttachmentNodeVm with this node as parent. The collection
            // is built once and reused until _children is set to null.
            return new AttachmentNodeVm(this, a, this._ph);
         })));

      /// <summary>
      /// The update children.
      /// </summary>
      /// <param name="actualObjects">
      /// The actual objects.
      /// </param>
      public override void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
      {
         // With no source there is nothing to swap.
         if (this.AttachmentSource == null)
         {
            return;
         }

         NamedObject no;
         // The source is replaced by the object with the same Id. The `as` cast leaves
         // AttachmentSource null if that object is not a NamedWithAttachments, and the CanExecute
         // checks then report false. Unlike Project_ProjectReloaded, this does not rewrite the
         // menu parameters or clear cached children.
         if (actualObjects.TryGetValue(this.AttachmentSource.Id, out no))
         {
            this.AttachmentSource = no as NamedWithAttachments;
         }
      }

      /// <summary>
      /// The manage versions cmd execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      public void ManageVersionsCmdExecute(object parameter)
      {
         using (var s = new ScopesLogger())
         using (var pl = new ProjectLocker(this._ph.ProjectDocument))
         {
            if (!pl.Locked)
            {
               Ump.Provider.MsgBox(
                  LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                  LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment,
                  MessageBoxButton.OK,
                  MessageBoxImage.Hand);
               return;
            }

            // This collects the distinct parent folders of attachments that have an item and a
            // folder, skipping the rest. Each folder is synced in the document, then each is
            // refreshed in the browser, before the version list is built.
            var previousLocations = this.AttachmentSource.Attachments.Where(a => a.ProjectItem != null && a.ProjectItem.ParentFolder != null).Select(a => a.ProjectItem.ParentFolder).Distinct().ToList();
            previousLocations.ForEach(l => this._ph.ProjectDocument.SyncFolder(l, false));
            previousLocations.ForEach(l => this._ph.ProjectBrowserViewModel.Update(l));
            // The source is passed as a ProjectItem; ManageVersionsCmdCanExecute only enables this
            // for sources of that type.
            var vm = new ManageLinksVm(this.AttachmentSource as ProjectItem);
            // If no versions are found, the menu is rebuilt so that the manage item is dropped if
            // its check now fails.
            if (vm.LinkVersions.Count == 0)
            {
               Ump.Provider.MsgBox(
                  LocalizedStrings.AttachmentsNodeVm_ManageVersionsCmdExecute_There_is_no_available_versions,
                  LocalizedStrings.RefVersionsManager,
                  MessageBoxButton.OK,
                  MessageBoxImage.Hand);
               this.UpdateContextMenu();
               return;
            }

            var w = new ManageLinks { ManageLinksVm = vm };
            // A null dialog result counts as cancel.
            if (w.ShowDialog() ?? false)
            {
               // Only a successful apply clears the cached children, refreshes every affected
               // location and master in the browser, and signals the tree to rebuild.
               if (vm.ApplyChanges(this._ph, false))
               {
                  this._children = null;
                  vm.AffectedLocations.ForEach(l => this._ph.ProjectBrowserViewModel.Update(l));
                  vm.AffectedMasters.ForEach(m => this._ph.ProjectBrowserViewModel.Update(m));
                  this.OnPropertyChanged(
                     PropertySupport.ExtractPropertyName<ObservableCollection<BaseTreeNodeVm>>(() => this.Children));
               }
               // The project is flagged for update whenever the dialog is accepted, even if
               // ApplyChanges returned false.
               pl.NeedUpdate = true;
            }
         }
      }

      /// <summary>
      /// The manage versions cmd can execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      /// <returns>
      /// The <see cref="bool"/>.
      /// </returns>
      public virtual bool ManageVersionsCmdCanExecute(object parameter)
      {
         // Example: a ProjectItem source has two attachments. One has a null ProjectItem and is
         // skipped; the other's item returns one entry from GetOtherVersions, so the result is
         // true.
         return this.AttachmentSource != null && this.AttachmentSource is ProjectItem
                && this.AttachmentSource.Attachments.Any(
                   at => at.ProjectItem != null && at.ProjectItem.GetOtherVersions().Any());
      }

      /// <summary>
      /// The reload all attachments cmd execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      public void ReloadAllAttachmentsCmdExecute(object parameter)
      {
         using (var s = new ScopesLogger())
         {
            // For each non-null attachment, this gets either the reloaded attachment or, on
            // failure, the original. That way the remove-and-add pass below keeps every
            // attachment.
            var replacedAttachments = new List<Attachment>();
            Attachment replaced = null;
            var errors = new List<string>();
            // The collector and the message session share MsgSessionId and last only for the
            // reload loop.
            using (SessionCollect<string>.Init(MsgSessionId))
            using (Ump.Provider.InitMsgSession(MsgSessionId))
            {
               foreach (var at in this.AttachmentSource.Attachments)
               {
                  if (at != null)
                  {
                     // A null result counts as failure: the original attachment is kept and its
                     // TargetName is reported below.
                     replaced = this.ReloadAttachment(at, MsgSessionId, true);
                     if (replaced != null)
                     {
                        replacedAttachments.Add(replaced);
                     }
                     else
                     {
                        replacedAttachments.Add(at);
                        errors.Add(at.TargetName);
                     }
                  }
               }
            }

            // The list is changed only after the loop, so Attachments is not modified while it is
            // being enumerated. Matching is by AttachmentId. Example: A reloads to A2 and B fails,
            // giving [A2, B]; A and B are removed by id, then A2 and B are appended in that order.
            replacedAttachments.ForEach(
               at =>
                  {
                     this.AttachmentSource.Attachments.Remove(
                        this.AttachmentSource.Attachments.FirstOrDefault(a => a.AttachmentId == at.AttachmentId));
                  });
            replacedAttachments.ForEach(at => { this.AttachmentSource.Attachments.Add(at); });
            // Cached children are invalidated and the menu is rebuilt. Then the command parameters
            // are pointed at the current source and CanExecute is re-evaluated.
            InvalidateChildren();
            UpdateContextMenu();
            UpdateContextMenuCommandParameter();

            // Failures are gathered and reported in one message after all reloads finish.
            if (errors.Any())
            {
               Ump.Provider.MsgBox(
                  LocalizedStrings.CannotUpdateTheDocument,
                  errors,
                  LocalizedStrings.AttachmentNodeVm_ReloadCmdExecute_Reload_Reference,
                  MessageBoxButton.OK,
                  MessageBoxImage.Hand);
            }
         }
      }

      /// <summary>
      /// The reload all attachments cmd can execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      /// <returns>
      /// The <see cref="bool"/>.
      /// </returns>
      public virtual bool ReloadAllAttachmentsCmdCanExecute(object parameter)
      {
         // The reload item is always added to the menu; this check disables it for ProjectItem
         // sources and for a null source.
         return this.AttachmentSource != null && !(this.AttachmentSource is ProjectItem);
      }

      /// <summary>
      /// The attach cmd execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      public void AttachCmdExecute(object parameter)
      {
         using (var s = new ScopesLogger())
         using (var pl = new ProjectLocker(_ph.ProjectDocument))
         {
            if (!pl.Locked)
            {
               Ump.Provider.MsgBox(
                  LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                  LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Attach,
                  MessageBoxButton.OK,
                  MessageBoxImage.Hand);
               return;
            }

            // The browser only allows mapped items to be shown and only lets project items be
            // selected.
            var browser = new ProjectItemsBrowser
            {
               Title = LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Select_item_to_attach,
               BrowserVm =
                  new BrowserVm { Project = _ph.ProjectDocument.Project, ShowProjectItems = true, OnlyMappedAllowed = true, OnlyItemsSelectable = true }
            };
            if (browser.ShowDialog() ?? false)
            {
               // A selection that is not a ProjectItem ends the command with no change.
               var masterItem = browser.SelectedItem as ProjectItem;

               if (masterItem != null)
               {
                  // The new attachment is prefilled from the selected item and points back to the
                  // source. It joins the collection only if the editor dialog is accepted.
                  var attachment = new Attachment
                  {
                     ProjectItem = masterItem,
                     AttachmentType = masterItem.Type,
                     MasterObject = this.AttachmentSource,
                     Name = masterItem.Name
                  };

                  var w = new AttachmentEditorWindow(this._ph)
                  {
                     Title = LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Create_attachment,
                     DataContext = new AttachmentVm(attachment)
                  };
                  if (w.ShowDialog() ?? false)
                  {
                     // After the add, the project is flagged for update and the cache is cleared
                     // so that Children rebuilds with the new node.
                     this.AttachmentSource.Attachments.Add(attachment);
                     pl.NeedUpdate = true;
                     this._children = null;
                     this.OnPropertyChanged(PropertySupport.ExtractPropertyName<ObservableCollection<BaseTreeNodeVm>>(() => this.Children));
                  }
               }
            }
         }
      }

      /// <summary>
      /// The attach cmd can execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      /// <returns>
      /// The <see cref="bool"/>.
      /// </returns>
      public virtual bool AttachCmdCanExecute(object parameter)
      {
         // Same rule as reload: enabled only for a non-null source that is not a ProjectItem.
         return this.AttachmentSource != null && !(this.AttachmentSource is ProjectItem);
      }

      #region Private Methods

      /// <summary>
      /// This points every non-separator item and its command at the current AttachmentSource and
      /// re-raises CanExecuteChanged. The existing items then act on the swapped object without
      /// rebuilding the menu.
      /// </summary>
      private void UpdateContextMenuCommandParameter()
      {
         foreach (var contextMenuItem in this._contextMenuItems)
         {
            if (!contextMenuItem.IsSeparator)
            {
               contextMenuItem.ItemCommand.Paramater = this.AttachmentSource;
               contextMenuItem.Parameter = this.AttachmentSource;
               contextMenuItem.ItemCommand.RaiseCanExecuteChanged();
            }
         }
      }

      /// <summary>
      /// The project_ project reloaded.
      /// </summary>
      /// <param name="sender">
      /// The sender.
      /// </param>
      /// <param name="e">
      /// The e.
      /// </param>
      protected override void Project_ProjectReloaded(object sender, SolriLia.ProjectReloadedEventArgs e)
      {
         NamedObject no;
         // On reload, the source is swapped for the fresh object with the same Id when one is
         // present.
         if (this.AttachmentSource != null && e.Objects.TryGetValue(this.AttachmentSource.Id, out no))
         {
            this.AttachmentSource = no as NamedWithAttachments;
         }

         // This runs even when no match was found, so the commands always re-evaluate CanExecute
         // after a reload.
         this.UpdateContextMenuCommandParameter();
      }

      #endregion Private Methods
   }
}
