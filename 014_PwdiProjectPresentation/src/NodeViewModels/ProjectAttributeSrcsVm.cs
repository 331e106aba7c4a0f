/*
 * Groups a project's attribute sources under one tree node and offers two menu commands that
 * create a new source. Both commands follow the same path. They lock the project, read the
 * existing sources, and make a ProjectAttributesSource with a fresh Guid. Then they run one browse
 * step on an editor view model and stop silently if the result is not a valid source. Otherwise
 * they show the editor window. On confirmation, the new source is added to the project, the
 * project is flagged for update, and a child node is appended. Children are built lazily from the
 * project's ProjectAttributesSources and cached in _children. Both commands are enabled only while
 * ObservableCommand.Observer is set.
 */
namespace PwdiProjectPresentation.NodeViewModels
{
   using System;
   using System.Collections.Generic;
   using System.Collections.ObjectModel;
   using System.Linq;

   using PwdiProject;

   using PwdiProjectPresentation.Editors;
   using PwdiProjectPresentation.Mappings;
   using PwdiProjectPresentation.Messages;

   /// <summary>
   /// The project attribute srcs vm.
   /// </summary>
   public class ProjectAttributeSrcsVm : BaseTreeNodeWithCommandsVm
   {
      #region Public Properties

      /// <summary>
      /// The Constructor .
      /// </summary>
      /// <param name="parent">The parent.</param>
      /// <param name="ph">The ph.</param>
      public ProjectAttributeSrcsVm(BaseTreeNodeWithCommandsVm parent, ProjectPresentation.IProjectHolder ph)
         : base(parent, null, ph)
      {
         // The base receives null as its object, so both menu items built next capture a null
         // parameter.
         this.Image = "/PwdiProjectPresentation;component/Images/Attrsrc16.png";
         this.UpdateContextMenu();
      }

      #endregion Public Properties

      /// <summary>
      /// The update context menu.
      /// </summary>
      protected override void UpdateContextMenu()
      {
         // Both items use CommandId.Create and differ only in which browse step their execute
         // method runs.
         this._contextMenuItems = new List<ContextMenuItem>() { new ContextMenuItem()
                                                                   {
                                                                      Name = LocalizedStrings.ProjectAttributeSrcsVm_UpdateContextMenu_Create_from_Work_Area___, 
                                                                      Parameter = this.Object, 
                                                                      ItemCommand = new ObservableCommand(
                                                                         o => this.CreateFromWorkAreaCmdCanExecute(o), 
                                                                         o => this.CreateFromWorkAreaCmdExecute(o), 
                                                                         this.Object, 
                                                                         CommandId.Create)
                                                                   }, 
                                                                   new ContextMenuItem()
                                                                      {
                                                                         Name = LocalizedStrings.ProjectAttributeSrcsVm_UpdateContextMenu_Create_from_ProjectWise_Project___, 
                                                                         Parameter = this.Object, 
                                                                         ItemCommand = new ObservableCommand(
                                                                            o => this.CreateFromConnectCmdCanExecute(o), 
                                                                            o => this.CreateFromConnectCmdExecute(o), 
                                                                            this.Object, 
                                                                            CommandId.Create)
                                                                      } };
         base.UpdateContextMenu();
      }

      /// <summary>
      /// The create from work area cmd execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      public void CreateFromWorkAreaCmdExecute(object parameter)
      {
         // If the lock cannot be taken, a message is shown and nothing changes.
         using (var s = new ScopesLogger())
         using (var pl = new ProjectLocker(this._ph.ProjectDocument))
         {
            if (!pl.Locked)
            {
               Ump.Provider.MsgBox(
                  LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, 
                  LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, 
                  System.Windows.MessageBoxButton.OK, 
                  System.Windows.MessageBoxImage.Hand);
               return;
            }

            // The current sources are read fresh for each command, not cached as in
            // ProjectAttributeSourceVm.
            var attrSources = PwAttrHelper.GetProjectAttributeSources(this._ph.ProjectDocument.Project, false);
            // A new Guid gives the source its Id before the editor sees it.
            var newProjectAttrSource = new ProjectAttributesSource() { Id = Guid.NewGuid() };

            var evm = new ProjectAttrSourceEditorViewModel(attrSources, newProjectAttrSource);
            // The browse step runs directly, before any window is shown. If it leaves the source
            // invalid, the command ends without showing the editor.
            evm.BrowsePwCmdExecute(null);

            if (!evm.IsValidSource)
            {
               return;
            }

            var w = new ProjectAttrSourceWindow(null) { ProjectAttrSourceEditorViewModel = evm };
            // A null dialog result counts as cancel, and nothing is added.
            if (w.ShowDialog() ?? false)
            {
               // The source the editor holds is added, the project is flagged for update, and a
               // node is appended to the cached children instead of rebuilding them.
               this._ph.ProjectDocument.Project.Add(evm.ProjectAttrSource);
               pl.NeedUpdate = true;
               this._children.Add(new ProjectAttributeSourceVm(this, evm.ProjectAttrSource, this._ph));
               this.OnPropertyChanged(
                  PropertySupport.ExtractPropertyName<ObservableCollection<BaseTreeNodeVm>>(() => this.Children));
            }
         }
      }

      /// <summary>
      /// The create from work area cmd can execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      /// <returns>
      /// The <see cref="bool"/>.
      /// </returns>
      public bool CreateFromWorkAreaCmdCanExecute(object parameter)
      {
         // Enabled only while the static ObservableCommand.Observer is non-null; the parameter is
         // ignored.
         return ObservableCommand.Observer != null;
      }

      /// <summary>
      /// The create from connect cmd execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      public void CreateFromConnectCmdExecute(object parameter)
      {
         using (var s = new ScopesLogger())
         using (var pl = new ProjectLocker(this._ph.ProjectDocument))
         {
            if (!pl.Locked)
            {
               Ump.Provider.MsgBox(
                  LocalizedStrings.EnviromentMappingsNodeViewModel_ImportCmdExecute_Cannot_lock_project, 
                  LocalizedStrings.EnviromentMappingsNodeViewModel_CreateCmdExecute_Create_Mapping, 
                  System.Windows.MessageBoxButton.OK, 
                  System.Windows.MessageBoxImage.Hand);
               return;
            }

            // Same steps as the work-area command, except that the browse step below is
            // BrowseConnectCmdExecute.
            var attrSources = PwAttrHelper.GetProjectAttributeSources(this._ph.ProjectDocument.Project, false);
            var newProjectAttrSource = new ProjectAttributesSource() { Id = Guid.NewGuid() };

            var evm = new ProjectAttrSourceEditorViewModel(attrSources, newProjectAttrSource);
            // An invalid source after this browse step ends the command before any window opens.
            evm.BrowseConnectCmdExecute(null);

            if (!evm.IsValidSource)
            {
               return;
            }

            var w = new ProjectAttrSourceWindow(null) { ProjectAttrSourceEditorViewModel = evm };
            if (w.ShowDialog() ?? false)
            {
               // On confirmation the new source joins the project and the tree, and the project is
               // flagged for update.
               this._ph.ProjectDocument.Project.Add(evm.ProjectAttrSource);
               pl.NeedUpdate = true;
               this._children.Add(new ProjectAttributeSourceVm(this, evm.ProjectAttrSource, this._ph));
               this.OnPropertyChanged(
                  PropertySupport.ExtractPropertyName<ObservableCollection<BaseTreeNodeVm>>(() => this.Children));
            }
         }
      }

      /// <summary>
      /// The create from connect cmd can execute.
      /// </summary>
      /// <param name="parameter">
      /// The parameter.
      /// </param>
      /// <returns>
      /// The <see cref="bool"/>.
      /// </returns>
      public bool CreateFromConnectCmdCanExecute(object parameter)
      {
         // Same enabling rule as the work-area command.
         return ObservableCommand.Observer != null;
      }

      /// <summary>
      /// The name.
      /// </summary>
      public override string Name
      {
         get
         {
            // The label is fixed, and the setter below discards assignments.
            return LocalizedStrings.ProjectAttributeSrcsVm_Name_Attribute_sources;
         }

         set
         {
         }
      }

      /// <summary>
      /// The children.
      /// </summary>
      public override ObservableCollection<BaseTreeNodeVm> Children => _children
                                                                        ?? (_children = new ObservableCollection<BaseTreeNodeVm>(
                                                                              _ph.ProjectDocument.Project.ProjectAttributesSources
                                                                                 .Select(pas => new ProjectAttributeSourceVm(this, pas, _ph))));
   }
}
