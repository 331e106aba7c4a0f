/*
 * Reloads the project document when the reload-latest command starts, then walks the attachments
 * of the active document's project item. Each attachment whose project item id is missing from the
 * references returned for the reloaded project is collected, and all attachments are passed on for
 * IFC recreation. WillStart does this work and returns null. Ended later refreshes the project
 * view model with the project item looked up again.
 */
using System.Collections.Generic;
using System.Linq;
using ProjectPlugin.Utils;
using PwdiProject;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  internal class ReloadLatestHandler: CommandHandler
  {
    /// <summary>
    /// Filled by WillStart with attachments whose project item id does not appear in the project's
    /// references. It is cleared at the start of each run, so it only reflects the latest one.
    /// </summary>
    private readonly List<PwdiProject.Attachment> _newAttachments = new List<Attachment>();

    public override bool? WillStart(object parameter)
    {
      using (new ScopesLogger())
      {
        _newAttachments.Clear();
        var projectItem = RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document);

        // target project item does not exist
        if (projectItem == null) return null;

        Application.Instance.ProjectDocument.Reload();

        var initRefs = ReferenceUtils.GetReferencesForProject(Application.UIApp.ActiveUIDocument.Document, Application.Instance.ProjectDocument.Project);

        // The project item is fetched again because the earlier one was read before Reload ran.
        projectItem = RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document);


        if (projectItem != null && projectItem.Attachments != null &&
            projectItem.Attachments.Any())
        {
          foreach (var refernce in projectItem.Attachments.Where(att => null != att.ProjectItem))
          {
            bool isUpdated;

            Application.Instance.ProjectDocument.GetMappedPath(refernce.ProjectItem, true, out isUpdated);

            // ProjectItem is checked again because GetMappedPath runs between the filter above and
            // this line.
            if (null == refernce.ProjectItem) continue;


            // Matching is by project item Id, so an attachment already present in the initial
            // references is not counted as new.
            if (initRefs.Any(at => at.ProjectItem != null && at.ProjectItem.Id == refernce.ProjectItem.Id))
            {
              continue;
            }

            _newAttachments.Add(refernce);
          }

          // IFC recreation receives every attachment, not only the new ones collected above.
          ReferenceUtils.RecreateIfcAttachments(Application.Instance.ProjectDocument, projectItem.Attachments);
        }


        return null; // do not trigger reloading
      }
    }

    public override void Ended(object parameter)
    {
      using (new ScopesLogger())
      {
        // Ended reads the project item afresh rather than keeping the one from WillStart.
        var projectItem = RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document);

        if (!ReferenceEquals(null, Application.Instance.ProjectViewModel)) Application.Instance.ProjectViewModel.Update(projectItem);
      }
    }

    public override void Dispose()
    {
    }
  }
}
