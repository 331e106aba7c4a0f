/*
 * Represents a project node whose children are the project's persons. The child nodes are built
 * lazily from Project.Persons on first read. Adding a person takes a project lock, shows a person
 * editor for a new Person, and adds it to the project only if the dialog is confirmed.
 * UpdateChildren keeps the same child collection in step with a map of current objects keyed by
 * Guid. The properties dialog binds the project object directly.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace PwdiProjectPresentation.NodeViewModels {
  public class ProjectPersonNodeViewModel : BaseTreeNodeWithCommandsVm  {
    /// <summary>
    /// Returns null whenever Object is not a Project.
    /// </summary>
    PwdiProject.Project Project {
      get { return Object as PwdiProject.Project; }
    }
    public ProjectPersonNodeViewModel(BaseTreeNodeWithCommandsVm parent, PwdiProject.Project p, IProjectHolder ph)
      : base(parent, p, ph) {
      this.Image = @"/PwdiProjectPresentation;component/Images/project.png";
    }

    protected override void UpdateContextMenu() {
      // The create entry uses this class's own command pair, while properties reuses the rename
      // pair with CommandId.Properties.
      _contextMenuItems = new List<ContextMenuItem> {
        new ContextMenuItem {
          Name = LocalizedStrings.ProjectPersonNodeViewModel_UpdateContextMenu_Add_person___,
          Parameter = Object,
          ItemCommand = new ObservableCommand(CreateCmdCanExecute, CreateCmdExecute, Object,CommandId.Create)
        },
        new ContextMenuItem {
          Name = LocalizedStrings.PersonNodeViewModel_UpdateContextMenu_Properties___,
          Parameter = Object,
          ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object,CommandId.Properties)
        }
      };
      base.UpdateContextMenu();
    }
    protected override System.Windows.Window EditorDialog {
      get {
        // The project's name fills the localized title's placeholder, and the window binds the
        // Project itself rather than a separate view model.
        return new ProjectPropertiesWindow {
          Title =
            string.Format(
              LocalizedStrings.ProjectPersonNodeViewModel_EditorDialog_Project___0___Properties,
              Project.Name),
          DataContext = Project
        };
      }
    }

    public void CreateCmdExecute(object parameter) {
      using (new ScopesLogger()) {
        // The lock is held for the whole dialog and release happens at the end of the using block.
        // If locking fails, a message box is shown and nothing is created.
        using (var l = new ProjectLocker(_ph.ProjectDocument)) {
          if (!l.Locked) {
            Ump.Provider.MsgBox(LocalizedStrings.ProjectPersonNodeViewModel_CreateCmdExecute_Cannot_lock_project, LocalizedStrings.ProjectPersonNodeViewModel_CreateCmdExecute_Create_Person);
            return;
          }

          // The person exists outside the project until confirmation, so cancelling (a false or
          // null result) just discards it.
          var u = new PwdiProject.Person();
          var pew = new Editors.PresonEditorWindow {
            Title = LocalizedStrings.ProjectPersonNodeViewModel_CreateCmdExecute_Create_Person,
            DataContext = new PersonEditorViewModel {
              Project = _ph.ProjectDocument.Project,
              User = u
            }
          };

          if (pew.ShowDialog() == true) {
            _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreatePerson);
            Project.Add(u);
            // If children were never read, no node is added here, because the lazy getter later
            // builds nodes from Project.Persons, which already includes the new person.
            if (_children != null)
              _children.Add(new PersonNodeViewModel(this, u, _ph));
            // Set only after a person was actually added.
            l.NeedUpdate = true;
            // Notifies bindings to re-read Children.
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
          }
        }
      }
    }
    public bool CreateCmdCanExecute(object parameter) {
      // Always enabled, because whether the project can be locked is checked only when the command
      // runs.
      return true;
    }
    public override ObservableCollection<BaseTreeNodeVm> Children {
      get {
        // On first read, one node is created per project person, and later reads return this same
        // collection.
        if (_children == null)
          _children = new ObservableCollection<BaseTreeNodeVm>(Project.Persons.Select(p => new PersonNodeViewModel(this, p, _ph)));
        return _children;
      }
    }
    public override void UpdateChildren(Dictionary<System.Guid, PwdiProject.NamedObject> actualObjects) {
      // Reconciles the children against the project's Persons list using the generic helper, with
      // PersonNodeViewModel as the node type.
      this.UpdateChildren<PersonNodeViewModel, PwdiProject.Person>(actualObjects, Project.Persons);
    }
  }
}
