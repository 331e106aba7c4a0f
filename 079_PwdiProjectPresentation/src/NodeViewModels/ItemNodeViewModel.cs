/*
 * Drives one tree node for a project item, standing either for the item itself or for one of its
 * versions. From the underlying ProjectItem it sets the node's display name, font weight,
 * repository-mapping flags, context menu, lazy children and thumbnail. The constructor and
 * UpdateItemView recompute the mapping flags and styles, and AddContextMenuItems rebuilds the menu
 * from the item's repository type, folder role and version state. The exclude and set-as-active
 * commands lock the project through ProjectLocker and change the project model. They then discard
 * cached child collections on this node and its parent, so the tree rebuilds them on the next
 * read.
 */
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Collections.ObjectModel;
using System.Diagnostics;
using DmsApi;
using DmsApi.Interfaces;
using Window = System.Windows.Window;

namespace PwdiProjectPresentation.NodeViewModels
{
  /// <summary>
  /// View model class for the <see cref="ProjectItem"/> object's node
  /// </summary>
  public sealed class ItemNodeViewModel : BaseTreeNodeWithCommandsVm
  {
    /// <summary>
    /// Cached thumbnail. Null means it is not loaded yet or was invalidated, so the Preview getter
    /// tries to load it again.
    /// </summary>
    private BitmapSource _preview;

    /// <summary>
    /// true, if the node shows specific version of the item
    /// </summary>
    public bool IsItemVersionNode { get; private set; }

    /// <summary>
    /// Most members below dereference this cast directly, so the node expects Object to be a
    /// ProjectItem.
    /// </summary>
    private ProjectItem Pitem => Object as ProjectItem;

    #region Constructors

    public ItemNodeViewModel(BaseTreeNodeWithCommandsVm parent, ProjectItem item, IProjectHolder ph, bool isVersionNode)
      : base(parent, item, ph)
    {
      IsItemVersionNode = isVersionNode;
      Image = "/PwdiProjectPresentation;component/Images/attachment.png";
      // The list must exist before AddContextMenuItems runs, because that method reads its Count
      // first.
      _contextMenuItems = new List<ContextMenuItem>();
      AddContextMenuItems();
      UpdateMappingState();
      UpdateItemStyles();
    }

    /// <summary>
    /// Overload for a node that stands for the item itself rather than for one of its versions.
    /// </summary>
    public ItemNodeViewModel(BaseTreeNodeWithCommandsVm parent, ProjectItem item, IProjectHolder ph) : this(parent, item, ph, false)
    {
    }

    #endregion

    private void UpdateItemStyles()
    {
      // Only items with a version label get a suffix. For Name "Plan.rvt" and VersionUI "3" the
      // node shows "Plan.rvt (3)", while Version "#0" shows the localized Initial label instead of
      // the label.
      if (Pitem.VersionUI != null)
      {
        if (Pitem.Version != "#0")
        {
          Name = Pitem.Name + " (" + Pitem.VersionUI + ")";
        }
        else
        {
          Name = Pitem.Name + " (" + LocalizedStrings.Initial + ")";
        }
      }

      // Bold and active styling applies only to version nodes; item nodes keep whatever FontWeight
      // and IsActive they already had.
      if (!IsItemVersionNode)
      {
        return;
      }

      // A version node is marked active only when it sits in the root folder, is the active
      // version and other versions exist, so a lone version is not highlighted.
      if (Pitem.ParentFolder.FolderRole == FolderRole.Root && Pitem.IsActive && Pitem.GetOtherVersions().Any())
      {
        FontWeight = FontWeights.SemiBold;
        IsActive = true;
        return;
      }

      FontWeight = FontWeights.Normal;
      IsActive = false;
    }

    private void UpdateMappingState()
    {
      if (Pitem.Document != null)
      {
        // All flags are cleared first so that a change of repository type does not leave an old
        // flag set. When Document is null, the flags are left as they were.
        IsPwMapped = IsLocalMapped = IsRsMapped = IsA360Mapped = IsProjectShareMapped = false;
        if (Pitem.Document.Repository.RepositoryType == RepositoryType.PW)
        {
          IsPwMapped = true;
        }
        else if (Pitem.Document.Repository.RepositoryType == RepositoryType.Local)
        {
          IsLocalMapped = true;
        }
        else if (Pitem.Document.Repository.RepositoryType == RepositoryType.RevitServer)
        {
          IsRsMapped = true;
        }
        else if (Pitem.Document.Repository.RepositoryType == RepositoryType.A360)
        {
          IsA360Mapped = true;
        }
        else if (Pitem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
        {
          IsProjectShareMapped = true;
        }
      }
    }

    private void UpdatePreview()
    {
      // Clearing the cache and raising the change makes bindings read Preview again, which reloads
      // the thumbnail from the current item's local file.
      _preview = null;
      OnPropertyChanged(PropertySupport.ExtractPropertyName<BitmapSource>(() => Preview));
    }

    /// <inheritdoc cref="BaseTreeNodeVm.UpdateItemView"/>
    public override void UpdateItemView()
    {
      UpdateMappingState();
      UpdateItemStyles();
    }

    private void AddContextMenuItems()
    {
      // The menu is rebuilt from scratch on each call, and its entries appear in the order they
      // are added below.
      if (_contextMenuItems.Count != 0)
      {
        _contextMenuItems.Clear();
      }

      if (Pitem.Document != null)
      {
        // Open is offered only for non-ProjectShare documents whose Version is null or empty.
        // ProjectShare documents get only the read-only entry below.
        if (Pitem.Document.Repository.RepositoryType != RepositoryType.ProjectShare && string.IsNullOrEmpty(Pitem.Version))
        {
          _contextMenuItems.Add(new ContextMenuItem
          {
            Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Open,
            Parameter = Object,
            ItemCommand = new ObservableCommand(
            OpenCmdCanExecute,
            OpenCmdExecute,
            Object,
            CommandId.Open)
          });
        }
        if (Pitem.IsPwMapped || Pitem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
        {
          _contextMenuItems.Add(new ContextMenuItem
          {
            Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Open_as_Read_Only,
            Parameter = Object,
            ItemCommand = new ObservableCommand(
            OpenCmdCanExecute,
            OpenCmdExecute,
            Object,
            CommandId.OpenReadOnly)
          });
        }
      }

      // Creating a local copy needs a document in a local repository whose item lies directly in a
      // DocRoot folder.
      if (Pitem.ParentFolder.FolderRole == FolderRole.DocRoot && Pitem.Document != null && Pitem.Document.Repository.RepositoryType == RepositoryType.Local)
      {
        _contextMenuItems.Add(new ContextMenuItem
        {
          Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Create_Local_Copy,
          Parameter = Object,
          ItemCommand = new ObservableCommand(
            OpenCmdCanExecute,
            OpenCmdExecute,
            Object,
            CommandId.CreateLocalCopy)
        });
      }

      // Items in the root folder get no exclude entry.
      if (Pitem.ParentFolder.FolderRole != FolderRole.Root)
      {
        _contextMenuItems.Add(new ContextMenuItem
        {
          Name = LocalizedStrings.Exclude_item,
          Parameter = Object,
          ItemCommand = new ObservableCommand(
            DeleteCmdCanExecute,
            DeleteCmdExecute,
            Object,
            CommandId.Delete)
        });
      }

      if (Pitem.IsPwMapped || Pitem.IsProjectShareMapped || Pitem.IsLocallyMapped)
      {
        _contextMenuItems.Add(ContextMenuItem.Separator);
        _contextMenuItems.Add(new ContextMenuItem
        {
          Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Show_in_explorer,
          Parameter = Object,
          ItemCommand = new ObservableCommand(
            ShowInExplorerCmdCanExecute,
            ShowInExplorerCmdExecute,
            Object,
            CommandId.ShowInExplorer)
        });
      }

      // Set-as-active appears only for PW-mapped root-folder items that are not yet active and
      // whose document extension passes IsSetAsCurrentEnabled.
      if (Pitem.IsPwMapped && Pitem.ParentFolder.FolderRole == FolderRole.Root && !Pitem.IsActive && IsSetAsCurrentEnabled(Pitem))
      {
        _contextMenuItems.Add(ContextMenuItem.Separator);
        _contextMenuItems.Add(new ContextMenuItem
        {
          Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Set_as_active_version,
          Parameter = Object,
          ItemCommand = new ObservableCommand(
            SetAsActiveCmdCanExecute,
            SetAsActiveCmdExecute,
            Object,
            CommandId.SetAsActiveVersion)
        });
      }

      // Called with null because the check reads only the item's document, not the parameter.
      if (DocumentPropertiesCmdCanExecute(null))
      {
        _contextMenuItems.Add(ContextMenuItem.Separator);
        _contextMenuItems.Add(new ContextMenuItem
        {
          Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Document_properties___,
          Parameter = Object,
          ItemCommand = new ObservableCommand(
            DocumentPropertiesCmdCanExecute,
            DocumentPropertiesCmdExecute,
            Object,
            CommandId.ShowInExplorer
          )
        });
      }

      // An observer, when one is set, may append its own entries here, before the Properties
      // entry, so that entry always ends the menu.
      if (ObservableCommand.Observer != null)
      {
        ObservableCommand.Observer.AddCustomItemsToMenu(Object, _contextMenuItems);
      }

      _contextMenuItems.Add(ContextMenuItem.Separator);
      _contextMenuItems.Add(new ContextMenuItem
      {
        Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Properties___,
        Parameter = Object,
        ItemCommand = new ObservableCommand(
          RenameCmdCanExecute,
          RenameCmdExecute,
          Object,
          CommandId.Rename)
      });
      
      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
    }

    protected override void UpdateContextMenu()
    {
      AddContextMenuItems();
    }

    /// <inheritdoc cref="BaseTreeNodeVm.SyncWithObject"/>
    public override void SyncWithObject()
    {
      // Brings the work-in-progress item up to date in the project document before the node is
      // redrawn.
      _ph.ProjectDocument.SyncWIPItem(Pitem);

      // Refresh this node in the UI
      bool selectedBack = IsSelected;
      // Selection is turned off around the refresh and then restored, so selection notifications
      // fire again against the updated node state.
      if (selectedBack)
      {
        IsSelected = false;
      }
      UpdateItemView();
      if (selectedBack)
      {
        IsSelected = true;
      }
    }

    private bool IsSetAsCurrentEnabled(ProjectItem pitem)
    {
      // These base extensions are accepted for every host year. Matching is done on the end of the
      // lowercased original document name.
      List<string> extensionList = new List<string> { ".rvt", ".ifc", ".ifcxml", ".ifczip", ".dwg", ".dxf", ".dgn", ".sat", ".skp", ".dwf", ".dwfx"};

      // Newer host years accept more formats. With VersionYear 2022 both extra groups are added,
      // with 2021 only the image and PDF group, and with 2020 just the base list.
      if (_ph.AppInfo.VersionYear > 2020)
      {
        extensionList.AddRange(new List<string> { ".bmp", ".png", ".jpg", ".jpeg", ".tif", ".pdf" });
      }
      if (_ph.AppInfo.VersionYear > 2021)
      {
        extensionList.Add(".3dm");
      }
      foreach (var ext in extensionList)
      {
        // For OriginalName "Tower.RVT" the lowercased name ends with ".rvt", so the method returns
        // true at the first match.
        if (pitem.Document.OriginalName.ToLower().EndsWith(ext))
        {
          return true;
        }
      }

      return false;
    }

    public override void DeleteCmdExecute(object parameter)
    {
      using (new ScopesLogger())
      {
        // The lock is held for the whole exclusion and released when the using block ends. If it
        // cannot be taken, the project is left unchanged.
        using (var locker = new ProjectLocker(_ph.ProjectDocument))
        {
          if (!locker.Locked)
          {
            Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.Exclude_item,
              System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
            return;
          }

          if (Object == null)
          {
            Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project, LocalizedStrings.Exclude_item, 
              System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
            return;
          }

          // The item's name is formatted into the confirmation text, and answering No leaves the
          // project untouched.
          if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.ExcludeConfirmation, Object.Name), LocalizedStrings.Exclude_item, 
          System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
          {
            locker.NeedUpdate = true;
            // HandleDeleteThisItem can still cancel when other projects link this item, in which
            // case the tree is not refreshed.
            if (HandleDeleteThisItem())
            {
              locker.NeedUpdate = true;
              // Remove children from the tree for refreshing
              _children?.Clear();
              // Resets the label to the plain object name, which drops any version suffix added by
              // UpdateItemStyles.
              Name = Object.Name;
              OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
              _ph.RaiseCurrentObjectUpdated(null);
              if (_parent != null)
              {
                parent._children = null; // Remove children from the tree for refreshing
                _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
              }
            }
          }
        }
      }
    }

    public bool ShowInExplorerCmdCanExecute(object parameter)
    {
      // Uses the same condition that adds the Show in explorer entry to the menu.
      return Pitem.IsPwMapped || Pitem.IsProjectShareMapped || Pitem.IsLocallyMapped;
    }

    public void ShowInExplorerCmdExecute(object parameter)
    {
      try
      {
        // PW documents are synced first and then opened through their DMS moniker. If no moniker
        // is returned, nothing opens.
        if (Pitem.Document.Repository.RepositoryType == RepositoryType.PW)
        {
          SyncWithObject();
          var moniker = PwdiProjectPresentationDms.Dms.Provider.DocumentInfo.GetMoniker(Pitem.Document.RepositoryId);
          if (moniker != null)
          {
            Process.Start(moniker);
          }
          return;
        }
        
        if (Pitem.Document.Repository.RepositoryType == RepositoryType.ProjectShare)
        {
          // The portal URL uses the mapped repository folder's id when the parent folder has one,
          // and otherwise the document's parent repository id.
          Process.Start(ProjectShareAPI.GetPortalFileUrl(Pitem.ParentFolder.Project.ConnectProjectId, Pitem.ParentFolder.MappedRepositoryFolder != null ? Pitem.ParentFolder.MappedRepositoryFolder.RepositoryId : Pitem.Document.ParentRepositoryId, Pitem.Document.RepositoryId));
          return;
        }

        if (Pitem.Document.Repository.RepositoryType == RepositoryType.Local)
        {
          // Passing /select with the quoted path makes Explorer open the containing folder with
          // the file highlighted. The quotes keep paths with spaces intact.
          var arg = "/select, \"" + Pitem.Document.RepositoryPath + "\"";
          Process.Start("explorer.exe", arg);
          return;
        }
        
        // Any other repository type hands the repository path straight to the shell.
        Process.Start(Pitem.Document.RepositoryPath);
      }
      catch
      {
        // Any exception from the branches above ends in a generic cannot-open message rather than
        // propagating.
        Ump.Provider.MsgBox(LocalizedStrings.CannotOpenLocation, LocalizedStrings.Error,
          System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
      }
    }

    public bool DocumentPropertiesCmdCanExecute(object parameter)
    {
      // Only PW and Local documents have a properties dialog, and the menu entry is added under
      // this same check.
      return Pitem.Document != null && (
               Pitem.Document.Repository.RepositoryType == RepositoryType.PW ||
               Pitem.Document.Repository.RepositoryType == RepositoryType.Local);
    }

    public void DocumentPropertiesCmdExecute(object parameter)
    {
      using (new ScopesLogger())
      {
        if (Pitem.Document.Repository.RepositoryType == RepositoryType.PW)
        {
          SyncWithObject();
          var res = PwdiProjectPresentationDms.Dms.Provider.UI.DocumentProperties(Pitem.Document.RepositoryId);
          // A secondary-button result from the DMS properties dialog is reported to the user as
          // the file not existing.
          if (DmsDialogResult.SecondaryButtonClicked == res)
          {
            Ump.Provider.MsgBox(string.Format(LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_The_file_is_not_existing, Pitem.Name), 
              LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_Properties,
              System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
          }
        }
        else if (Pitem.Document.Repository.RepositoryType == RepositoryType.Local)
        {
          // For local documents, RepositoryId is used as the file path; it is checked on disk and
          // then handed to the shell properties dialog.
          if (System.IO.File.Exists(Pitem.Document.RepositoryId))
          {
            Shell32.ShowFileProperties(Pitem.Document.RepositoryId);
            return;
          }

          Ump.Provider.MsgBox(string.Format(LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_The_file_is_not_existing, Pitem.Name), 
            LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_Properties,
            System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
        }
      }
    }

    protected override Window EditorDialog => new ItemEditorWindow
    {
      Title = LocalizedStrings.ItemNodeViewModel_EditorDialog_Item_Properties,
      DataContext = new ItemEditorViewModel
      {
        ProjectDocument = _ph.ProjectDocument,
        Item = Pitem
      }
    };

    protected override bool HandleDeleteThisItem()
    {
      // At most five linking project names are listed in the warning.
      const int showItemNum = 5;
      // Finds the projects that link this item. A nonempty result needs the user's consent before
      // the item is removed.
      var masterProj = _ph.ProjectDocument.Project.GetMasterProjects(new List<ProjectItem>() { Pitem });
      if (masterProj.Count > 0)
      {
        // With seven linking projects, the first five names are joined by newlines and "..." is
        // appended. With three, all names are joined and a newline is appended. Aggregate has
        // input here because Count is above zero.
        var alertStr = masterProj.Take(showItemNum).Select(item => item.Name).Aggregate((i, j) => i + "\n" + j);
        alertStr += masterProj.Count > showItemNum ? "..." : "\n";
        // The surrounding newlines set the name list apart inside the formatted message, which
        // also receives the total count.
        alertStr = "\n" + alertStr + "\n";
        alertStr = string.Format(LocalizedStrings.ItemNodeViewModel_HandleDeleteThisItem_Selected_to_exclude_item_is_linked_by_project_s_Are_you_sure_you_want_to_exclude_selected_item_anyway, 
          masterProj.Count, alertStr);
        if (MessageBoxResult.Yes != Ump.Provider.MsgBox(alertStr, LocalizedStrings.ItemNodeViewModel_HandleDeleteThisItem_Exclude_item, 
          System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question))
        {
          return false;
        }
      }

      // The item is removed from the project and then from its parent folder. Returning true tells
      // DeleteCmdExecute to refresh the tree.
      _ph.ProjectDocument.Project.Remove(Pitem);
      Pitem.ParentFolder.Remove(Pitem);
      return true;
    }

    public void OpenCmdExecute(object parameter)
    {
    }

    public bool OpenCmdCanExecute(object parameter)
    {
      return true;
    }

    public void SetAsActiveCmdExecute(object parameter)
    {
      // Only version nodes can switch the active version; the item node itself ignores the
      // command.
      if (!IsItemVersionNode)
      {
        return;
      }

      using (new ScopesLogger())
      {
        using (var locker = new ProjectLocker(_ph.ProjectDocument))
        {
          if (!locker.Locked)
          {
            Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.Error,
              System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
            return;
          }

          if (Object == null)
          {
            Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project, LocalizedStrings.Error,
              System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
            return;
          }

          // CanSwitchVersion decides, with the link reloader, whether the switch may proceed. A
          // false result ends the command without a message.
          if (!Pitem.CanSwitchVersion(_ph.LinkReloader))
          {
            return;
          }

          // When the item is used more than once in open documents, the user must confirm.
          // Answering No cancels before anything changes.
          if (_ph.LinkReloader.GetUsagesInActiveDocumentsCount(Pitem) > 1 && 
              Ump.Provider.MsgBox(string.Format(LocalizedStrings.References0LinkedToMoreThanOneOpened, Pitem.Name), 
                LocalizedStrings.ItemNodeViewModel_SetAsActiveCmdExecute_Confirmation, 
            System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.No)
          {
            return;
          }

          List<Attachment> updatedAttachments;
          // Switches the active version and returns the attachments whose links changed. On
          // failure, nothing further is updated.
          if (!_ph.ProjectDocument.SetAsActiveVersionWithSwitch(Pitem, out updatedAttachments, true))
          {
            return;
          }

          // Set only after the switch succeeds, so the locker knows the project changed.
          locker.NeedUpdate = true;
          if (updatedAttachments.Any())
          {
            // Changed links are reloaded. Then each distinct master object of those attachments is
            // refreshed once in the project browser.
            _ph.LinkReloader.ReloadLinks(updatedAttachments.ToList());
          }
          // Refresh mapped state for all updated master items
          updatedAttachments.Select(a => a.MasterObject).Distinct().ToList().ForEach(m => _ph.ProjectBrowserViewModel.Update(m as ProjectItem));
        
          OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
          _ph.RaiseCurrentObjectUpdated(null);
          if (_parent != null)
          {
            _parent._children = null; // Remove children from the tree for refreshing
            _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
            // Reading Children here rebuilds the sibling list, and the first sibling whose item is
            // now active gets selected. Every sibling is cast to ItemNodeViewModel.
            foreach (ItemNodeViewModel sibling in _parent.Children)
            {
              if (sibling.Pitem.IsActive)
              {
                sibling.IsSelected = true;
                break;
              }
            }
          }

          // When the parent is the item node that lists the versions, it is repointed at this
          // version's item and restyled. Its cached preview is also cleared so it shows the new
          // active version.
          if (_parent is ItemNodeViewModel)
          {
            var parent = _parent as ItemNodeViewModel;
            parent.Object = Pitem;
            parent.UpdateItemView();
            parent.UpdatePreview();
          }
        }
      }
    }
    
    /// <summary>
    /// Walks up through nested item nodes until it reaches a folder node. It returns null at the
    /// top of the tree or on reaching any other parent type.
    /// </summary>
    private FolderNodeViewModel GetParentFolderVm(ItemNodeViewModel node = null)
    {
      if (node == null)
      {
        node = this;
      }

      if (node.parent == null)
      {
        return null;
      }

      if (node.parent is FolderNodeViewModel)
      {
        return node.parent as FolderNodeViewModel;
      }

      if (node.parent is ItemNodeViewModel)
      {
        return GetParentFolderVm(node.parent as ItemNodeViewModel);
      }

      return null;
    }

    public bool SetAsActiveCmdCanExecute(object parameter)
    {
      // Enabled only on a version node whose item is inactive and has other versions.
      return IsItemVersionNode && !Pitem.IsActive && Pitem.GetOtherVersions().Any();
    }

    public override ObservableCollection<BaseTreeNodeVm> Children
    {
      get
      {
        // Children are built once and cached. Setting _children to null elsewhere forces a rebuild
        // on the next read.
        if (_children == null)
        {
          _children = new ObservableCollection<BaseTreeNodeVm>();
          // Attachments take precedence: an item with attachments shows a single attachments node
          // and no version list.
          if (Pitem.Attachments != null && Pitem.Attachments.Count > 0)
          {
            _children.Add(new AttachmentsNodeVm(this, Pitem, _ph));
          }
          else if (!IsItemVersionNode && Pitem.GetOtherVersions().Any())
          {
            // Only the item node lists versions, creating one version node per entry of
            // GetAllVersions, so version nodes never nest further versions.
            foreach (var item in Pitem.GetAllVersions())
            {
              _children.Add(new ItemNodeViewModel(this, item, _ph, true));
            }
          }
        }
        return _children;
      }
    }
    
    public BitmapSource Preview
    {
      get
      {
        // The thumbnail is loaded from the item's local file, if that file exists, at most 256 by
        // 256 pixels. A missing file or failed extraction leaves the cache null, so the next read
        // tries again.
        if (_preview == null && Pitem.Document != null)
        {
          var localPath = Pitem.GetLocalPath(false);
          if (!string.IsNullOrEmpty(localPath) && System.IO.File.Exists(localPath))
          {
            _preview = ThumbnailExtractor.GetThumbnail(localPath, 256, 256, ThumbnailOptions.ThumbnailOnly);
            if (_preview != null)
            {
              // Freezing makes the bitmap read-only, which lets WPF share it across threads.
              _preview.Freeze();
            }
          }
        }
        return _preview;
      }
    }

    public string ConnectedUser
    {
      get
      {
        // Non-PW items and items without a logged-in connection return an empty string; otherwise
        // the result has the form "user @ datasource".
        if (!IsPwItem)
        {
          return "";
        }
        var con = ((ISession)PwdiProjectPresentationDms.Dms.Provider).GetConnectionByDocument(Pitem.Document.RepositoryId);
        if (con == null || !con.IsLoggedIn)
        {
          return "";
        }

        return con.User + " @ " + con.Datasource;
      }
    }
    
    public bool IsPwItem
    {
      get
      {
        // True only when the item has a document stored in a PW repository.
        if (Pitem.Document == null)
        {
          return false;
        }
        
        if (Pitem.Document.Repository.RepositoryType != RepositoryType.PW)
        {
          return false;
        }
        return true;
      }
    }
  }
}
