/*
 * Represents one project person as a leaf in the tree. It offers two context menu commands, edit
 * and delete. Deleting removes the person from the project held by the holder. The editor dialog
 * edits this node's person against that same project.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels {
  public class PersonNodeViewModel : BaseTreeNodeWithCommandsVm {
    public PersonNodeViewModel(BaseTreeNodeWithCommandsVm parent, PwdiProject.Person p, IProjectHolder ph) :
      base(parent, p, ph) {
      this.Image = @"/PwdiProjectPresentation;component/Images/person.png";
    }

    protected override void UpdateContextMenu() {
      // The list is replaced on each call and assigned before the base call runs.
      _contextMenuItems = new List<ContextMenuItem> {
        new ContextMenuItem {
          Name = LocalizedStrings.PersonNodeViewModel_UpdateContextMenu_Properties___,
          Parameter = Object,
          ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object,CommandId.Edit)
        },
        new ContextMenuItem {
          Name = LocalizedStrings.PersonNodeViewModel_UpdateContextMenu_Delete,
          Parameter = Object,
          ItemCommand = new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute, Object,CommandId.Delete)
        }
      };
      base.UpdateContextMenu();
    }

    protected override bool HandleDeleteThisItem() {
      // The `as` cast yields null if Object is not a Person.
      _ph.ProjectDocument.Project.Remove(this.Object as PwdiProject.Person);
      return true;
    }
    public override ObservableCollection<BaseTreeNodeVm> Children {
      // A person has no child nodes, so this returns null rather than an empty collection.
      get { return null; }
    }

    protected override Window EditorDialog {
      get {
        // Each read of this property builds a new window and view model, bound to the current
        // project and this node's person.
        return new PresonEditorWindow {
          Title = LocalizedStrings.PersonNodeViewModel_EditorDialog_Person_Properties,
          DataContext = new PersonEditorViewModel
          {
            Project = _ph.ProjectDocument.Project,
            User = this.Object as PwdiProject.Person
          }
        };
      }
    }
  }
}
