/*
 * Shows one ProjectAttributesSource as a leaf node in the project tree, with Edit and Delete menu
 * items bound to the base class's rename and delete commands. The overrides here supply the editor
 * window and the removal step. The editor is given the project's attribute sources, wrapped as
 * ProjectAttributesSourceVM objects, together with this node's source. That list is built on first
 * use and cached in _attrSources for the node's lifetime.
 */
namespace PwdiProjectPresentation.NodeViewModels
{
   using System;
   using System.Collections.Generic;
   using System.Collections.ObjectModel;
   using System.Linq;
   using System.Windows;

   using PwdiProject;

   using PwdiProjectPresentation.Editors;
   using PwdiProjectPresentation.Mappings;
   using PwdiProjectPresentation.Messages;

   /// <summary>
   /// The project attribute source vm.
   /// </summary>
   public class ProjectAttributeSourceVm : BaseTreeNodeWithCommandsVm
   {
      /// <summary>
      /// The _attr sources.
      /// </summary>
      private IList<IAttributeSource> _attrSources;

      /// <summary>
      /// The Constructor .
      /// </summary>
      /// <param name="parent">The parent.</param>
      /// <param name="pas">The pas.</param>
      /// <param name="ph">The ph.</param>
      public ProjectAttributeSourceVm(BaseTreeNodeWithCommandsVm parent, 
         ProjectAttributesSource pas, 
         ProjectPresentation.IProjectHolder ph)
         : base(parent, pas, ph)
      {
         this.Image = "/PwdiProjectPresentation;component/Images/Attrsrc16.png";
      }

      /// <summary>
      /// The update context menu.
      /// </summary>
      protected override void UpdateContextMenu()
      {
         // The list is replaced on each call; both commands capture this.Object, the
         // ProjectAttributesSource passed to the constructor.
         this._contextMenuItems = new List<ContextMenuItem>()
                                     {
                                        new ContextMenuItem()
                                           {
                                              Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Edit___, 
                                              Parameter = this.Object, 
                                              ItemCommand = new ObservableCommand(
                                                 o => this.RenameCmdCanExecute(o), 
                                                 o => this.RenameCmdExecute(o), 
                                                 this.Object, 
                                                 CommandId.Edit)
                                           }, 
                                        new ContextMenuItem()
                                           {
                                              Name = LocalizedStrings.MappingNodeViewModel_UpdateContextMenu_Delete, 
                                              Parameter = this.Object, 
                                              ItemCommand = new ObservableCommand(
                                                 o => this.DeleteCmdCanExecute(o), 
                                                 o => this.DeleteCmdExecute(o), 
                                                 this.Object, 
                                                 CommandId.Delete)
                                           }
                                     };
         base.UpdateContextMenu();
      }

      /// <summary>
      /// The handle delete this item.
      /// </summary>
      /// <returns>
      /// The <see cref="bool"/>.
      /// </returns>
      protected override bool HandleDeleteThisItem()
      {
         // The source is removed from the project and true is returned unconditionally.
         var source = this.Object as ProjectAttributesSource;
         this._ph.ProjectDocument.Project.Remove(source);
         return true;
      }

      /// <summary>
      /// Gets the attr sources.
      /// </summary>
      private IList<IAttributeSource> AttrSources
      {
         get
         {
            // The list is built only once a project exists. While Project is null this returns
            // null and tries again on the next read. Once built, it is not refreshed, so sources
            // added later are missing until a new node is created.
            if ((this._attrSources == null) && (this._ph.ProjectDocument.Project != null))
            {
               this._attrSources =
                  PwAttrHelper.GetProjectAttributeSources(
                        this._ph.ProjectDocument.Project,
                        false)
                     .Select(e => new ProjectAttributesSourceVM(e)).ToList<IAttributeSource>();
            }

            return this._attrSources;
         }
      }

      /// <summary>
      /// Gets the editor dialog.
      /// </summary>
      protected override Window EditorDialog
      {
         get
         {
            // A new window and editor view model are created on each read. If the project was
            // null, the editor receives a null source list.
            return new ProjectAttrSourceWindow(null) { ProjectAttrSourceEditorViewModel = new ProjectAttrSourceEditorViewModel(this.AttrSources, this.Object as ProjectAttributesSource) };
         }
      }

      /// <summary>
      /// The children.
      /// </summary>
      public override ObservableCollection<BaseTreeNodeVm> Children => null;
   }
}
