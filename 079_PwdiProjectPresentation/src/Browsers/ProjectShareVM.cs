/*
 * View model for a project-share browser dialog. Right away it starts a background request for the
 * project's root folder through ConnectClient. On its first read, Root returns a loading
 * placeholder, then swaps in either the root folder node or an error entry once the request ends.
 * The model also holds the selection mode flags that the nodes read, and it works out whether the
 * current selection can be confirmed.
 */
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectShare;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace PwdiProjectPresentation.Browsers
{
   public class ProjectShareVM : PropertyObservable
   {
      private Task<Folder> _obtainRoot;
      private readonly Project _project;
      private ProjectShareNodeVM _selectedNode;

      public ProjectShareVM(Project project)
      {
         _project = project;
         CreateLoadingTasks();
      }

      private void CreateLoadingTasks()
      {
         // Runs once from the constructor, so the root request is already under way before any
         // view binds to Root.
         _obtainRoot = Task.Factory.StartNew(() => ConnectClient.ConnectClient.Instance.GetProjectRoot(_project.ConnectProjectId, _project.ConnectProjectName));
      }

      public string Title { get; set; }

      public bool ForFileSelection { get; set; }

      public ProjectShareNodeVM SelectedNode
      {
         get => _selectedNode;
         set
         {
            _selectedNode = value;
            OnPropertyChanged(() => SelectedNode);
            OnPropertyChanged(() => CanSelect);
         }
      }
      /// <summary>
      /// Refreshed by SelectedNode's setter, since it depends on both the node and that node's
      /// IsSelectable.
      /// </summary>
      public bool CanSelect => SelectedNode != null && SelectedNode.IsSelectable;
      public bool CanSelectRoot { get; set; }

      private ObservableCollection<BaseTreeNodeVm> _content;
      /// <summary>
      /// Lazy: only the first read starts watching _obtainRoot, and later reads return whichever
      /// collection is current.
      /// </summary>
      public ObservableCollection<BaseTreeNodeVm> Root
      {
         get
         {
            if (_content == null)
            {
               _content = new ObservableCollection<BaseTreeNodeVm>();
               _content.Add(new ProjectShareNodeVM(this, null, new NamedObject() {Name = LocalizedStrings.ProjectShareVM_Root_Loading___}));
               _obtainRoot.ContinueWith(t =>
               {
                  // A new collection is built rather than the placeholder being cleared, and
                  // raising the Root change makes bindings read it again; if the result is null,
                  // it stays empty and no change is raised.
                  _content = new ObservableCollection<BaseTreeNodeVm>();
                  if (t.IsFaulted)
                  {
                     _content.Add(new ProjectShareNodeVM(this, null, new NamedObject() {Name = t.Exception.GetBaseException().Message}));
                     OnPropertyChanged(() => Root);
                  }
                  else if (t.Result != null)
                  {
                     var f = new ProjectShareFolderNodeVM(this, null, t.Result) {IsSelected = true};
                     // The constructor has already started a load, so this call returns at once
                     // while that load is still running.
                     f.UpdateContent();
                     _content.Add(f);
                     OnPropertyChanged(() => Root);
                  }
               });
            }
            return _content;
         }
      }
   }
}
