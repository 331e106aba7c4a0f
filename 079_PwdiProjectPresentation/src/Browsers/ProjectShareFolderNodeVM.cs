/*
 * Tree node for a folder in a project-share browser, which loads its subfolders (and its files
 * when choosing files) on background tasks and turns them into child nodes sorted by name. Until
 * the first load finishes, the node holds a single loading placeholder. When a load ends,
 * UpdateContent swaps the child list in one step and raises a Children change, and the Children
 * getter then refills one shared observable collection from that list. Create and rename commands
 * open a RenameWindow, check the name, call the folder's own operations and then reload or rename
 * the node.
 */
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectShare;
using ProjectWise.Integrations.Common.Utils;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Folder = PwdiProjectPresentation.ProjectShare.Folder;
using File = PwdiProjectPresentation.ProjectShare.File;

namespace PwdiProjectPresentation.Browsers
{  
   public class ProjectShareFolderNodeVM : ProjectShareNodeVM
   {
      /// <summary>
      /// Pending fetches of subfolders and files, started together by UpdateContent and awaited
      /// inside its background task.
      /// </summary>
      private Task<IEnumerable<Folder>> _obtainFolders;
      private Task<IEnumerable<File>> _obtainFiles;

      private Folder Folder => Object as Folder;
      /// <summary>
      /// Snapshot of child nodes that is replaced as a whole after each load, never edited in
      /// place; Children copies it into _observableContent on every read.
      /// </summary>
      private List<ProjectShareNodeVM> _content = new List<ProjectShareNodeVM>();
      private readonly ObservableCollection<BaseTreeNodeVm> _observableContent = new ObservableCollection<BaseTreeNodeVm>();

      public ProjectShareFolderNodeVM(ProjectShareVM model, BaseTreeNodeVm parent, Folder folder) : base(model, parent, folder)
      {
         Image = "/PwdiProjectPresentation;component/Images/folder.png";
         // Placeholder child shown until the first load completes; IsExpanded uses a single
         // non-ProjectShareObject child like this as its cue to reload.
         _content.Add(new ProjectShareNodeVM(_model, this, new NamedObject() { Name = LocalizedStrings.ProjectShareFolderNodeVM_ProjectShareFolderNodeVM_Loading___ }));
         // Child folder nodes are built through this same constructor, so each load also starts
         // loads for every folder it finds.
         UpdateContent();

         CreateFolderCmd = new RelayCommand(CreateFolderCmdCanExecute, CreateFolderCmdExecute);
         RenameFolderCmd = new RelayCommand(RenameFolderCmdCanExecute, RenameFolderCmdExecute);
         // Folders can be chosen only when the browser is not choosing files, and a root node (no
         // parent) is also blocked unless the model allows root selection.
         IsSelectable = !model.ForFileSelection;
         if (parent == null && !model.CanSelectRoot)
         {
            IsSelectable = false;
         }
      }

      public RelayCommand CreateFolderCmd { get; set; }
      public RelayCommand RenameFolderCmd { get; set; }

      /// <summary>
      /// Guards against overlapping loads and is cleared at the end of the background task; a call
      /// made while it is set is ignored, including its objectToSelect.
      /// </summary>
      private bool _updating = false;

      /// <summary>
      /// Rejects empty names silently, and names with any path or wildcard character after showing
      /// an error box; the rename dialog uses it as its check.
      /// </summary>
      private bool ValidateFolderName(string name)
      {
         if (string.IsNullOrEmpty(name)) return false;
         if (-1 != name.LastIndexOfAny(new[] { '\\', '/', ':', '*', '?', '"', '<', '>', '|' }))
         {
            Ump.Provider.MsgBox(LocalizedStrings.PSFolderNameCannotContainChars, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
            return false;
         }
         return true;
      }
      public void CreateFolderCmdExecute(object parameter)
      {
         var f = new NamedObject() { Name = "New Folder" };
         int k = 1;
         // Picks the first free default name among the current children, capped at 1000: if "New
         // Folder" and "New Folder (2)" exist, k becomes 2 then 3, giving "New Folder (3)".
         while (Children.Any(cf => cf.Name == f.Name) && k < 1000)
            f.Name = $"New Folder ({++k})";
         var res = new RenameWindow()
         {
            ShowDescription = false,
            Title = LocalizedStrings.ProjectShareFolderNodeVM_CreateFolderCmdExecute_Create_Folder,
            DataContext = f,
            ValidateName = ValidateFolderName
         }.ShowDialog();
         if (res == true)
         {
            var newFolder = Folder.CreateFolder(f.Name, f.Description);
            if (newFolder == null)
            {
               Ump.Provider.MsgBox(LocalizedStrings.ProjectShareFolderNodeVM_CreateFolderCmdExecute_Failed_to_create_the_new_folder_, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Hand);
               return;
            }
            // Reloads the children and passes the new folder so the load can expand this node and
            // select it once it appears.
            UpdateContent(newFolder);
         }
      }
      public bool CreateFolderCmdCanExecute(object parameter)
      {
         return true;
      }

      public void RenameFolderCmdExecute(object parameter)
      {
         var obj = new NamedObject()
         {
            Name = Folder.Name,
            Description = Folder.Description
         };

         var res = new RenameWindow()
         {
            ShowDescription = false,
            Title = LocalizedStrings.ProjectShareFolderNodeVM_RenameFolderCmdExecute_Rename_Folder,
            DataContext = obj,
            ValidateName = ValidateFolderName
         }.ShowDialog();
         if (res == true)
         {
            // When Rename returns false, the node and the cached folder are left unchanged and no
            // message is shown.
            if (Folder.Rename(obj.Name, obj.Description))
            {
               Name = obj.Name;
               // RenameFolder request do not looks like update cached folder
               Folder.Name = Name;
            }
         }
      }
      public bool RenameFolderCmdCanExecute(object parameter)
      {
         // The root node has no parent and so cannot be renamed.
         return _parent != null;
      }

      internal void UpdateContent(NamedObject objectToSelect = null)
      {
         if (_updating) return;
         _updating = true;
         // Folder.Folders and Folder.Files are read on pool threads, so slow requests do not block
         // the caller.
         _obtainFolders = Task.Factory.StartNew(() => Folder.Folders);
         if (_model.ForFileSelection)
            _obtainFiles = Task.Factory.StartNew(() => Folder.Files);
         Task.Factory.StartNew(() =>
         {
            var newContent = new List<ProjectShareNodeVM>();
            try
            {
               // Waiting on Result rethrows any fetch failure into the catch, which replaces the
               // whole list with a single failure entry.
               newContent.AddRange(_obtainFolders.Result.OrderBy(f => f.Name).Select(f => new ProjectShareFolderNodeVM(_model, this, f) {Name = f.Name}));
               if (_model.ForFileSelection)
               {
                  newContent.AddRange(_obtainFiles.Result.OrderBy(f=>f.Name).Select(f => new ProjectShareFileNodeVM(_model, this, f) {Name = f.Name}));
               }
            }
            catch
            {
               newContent.Add(new ProjectShareNodeVM(_model, null, new NamedObject() {Name = LocalizedStrings.FailedToObtainContent}));
            }

            if (objectToSelect != null)
            {
               // The new item is matched by Id, not by reference, because the child nodes wrap
               // freshly fetched objects.
               var selectedObject = newContent.FirstOrDefault(c => c.Object.Id == objectToSelect.Id);
               if (selectedObject != null && selectedObject.IsSelectable)
               {
                  // Expanding first keeps the selected child visible; this runs before _content is
                  // swapped.
                  if (!IsExpanded)
                     IsExpanded = true;
                  selectedObject.IsSelected = true;
               }
            }
            _content = newContent;
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
            _updating = false;
         });
      }

      /// <summary>
      /// Every read clears and refills the same collection, so bindings keep one instance and see
      /// the current snapshot.
      /// </summary>
      public override ObservableCollection<BaseTreeNodeVm> Children
      {
         get
         {
            _observableContent.Clear();
            _content.ForEach(n => _observableContent.Add(n));
            return _observableContent;
         }
      }

      public override bool IsExpanded
      {
         get => _isExpanded;
         set
         {
            if (value == _isExpanded)
               return;
            _isExpanded = value;
            // Reloads on expansion only when the content is a single entry whose object is not a
            // ProjectShareObject, so a folder with one real child is not reloaded.
            if (_isExpanded && _content.Count == 1 && !(_content[0].Object is ProjectShareObject))
            {
               UpdateContent();
            }
            OnPropertyChanged(() => IsExpanded);
         }
      }
   }
}
