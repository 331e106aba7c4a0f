/*
 * Presents a template project as a tree node whose only menu command adds a folder through the
 * ProjectInfoVm. Its children are folder nodes, built lazily from the project's folders and cached
 * in _children. The constructor stores ProjInfo before rebuilding the menu, because the command
 * and the child nodes depend on it.
 */
using PwdiProject;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using DmsApi;

namespace PwdiProjectPresentation.NodeViewModels
{
  public sealed class TemplateProjectNodeVM : ProjectNodeViewModel
  {
    private ProjectInfoVm ProjInfo { get; set; }

    private Project Project => Object as Project;

    #region Constructors

    public TemplateProjectNodeVM(BaseTreeNodeWithCommandsVm parent, ProjectInfoVm pi, Project proj)
      : base(parent, proj, null)
    {
      ProjInfo = pi;
      UpdateContextMenu();
    }

    #endregion

    protected override void UpdateContextMenu()
    {
      _contextMenuItems = new List<ContextMenuItem> 
      { 
        new ContextMenuItem()
        {
          Name = LocalizedStrings.AddFolder,
          Parameter = Object,
          ItemCommand = new ObservableCommand(
            CreateLocationCmdCanExec, 
            CreateLocationCmdExec,
            Object,
            CommandId.CreateLocation)
        } 
      };

      OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
    }

    public override ObservableCollection<BaseTreeNodeVm> Children
    {
      get
      {
        if (_children == null)
        {
          _children = new ObservableCollection<BaseTreeNodeVm>();
          // Each folder of the project gets one template folder node, created only on the first
          // read.
          foreach (var f in Project.Folders)
          {
            _children.Add(new TemplateFolderNodeVM(this, ProjInfo, f));
          }
        }
        return _children;
      }
    }

    public void CreateLocationCmdExec(object parameter)
    {
      // AddFolder receives the menu parameter, which is the project object, as a ProjectFolder. A
      // null result adds no node.
      ProjectFolder subFolder = ProjInfo.AddFolder(parameter as ProjectFolder);
      if (subFolder != null)
      {
        _children.Add(new TemplateFolderNodeVM(this, ProjInfo, subFolder));
      }
    }
    public bool CreateLocationCmdCanExec(object parameter)
    {
      return true;
    }
  }
}
