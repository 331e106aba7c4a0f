/*
 * Tree node for a file in a project-share browser: it shows an attachment icon and can be picked
 * only when the browser is choosing files.
 */
using PwdiProject;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectShare;
using File = PwdiProjectPresentation.ProjectShare.File;

namespace PwdiProjectPresentation.Browsers
{
   public class ProjectShareFileNodeVM : ProjectShareNodeVM
   {
      public ProjectShareFileNodeVM(ProjectShareVM model, BaseTreeNodeVm parent, File file) : base(model, parent, file)
      {
         Image = "/PwdiProjectPresentation;component/Images/attachment.png";
         IsSelectable = model.ForFileSelection;
      }
   }
}
