/*
 * Hooks the reload-latest command: before it runs, WillStart reloads the project document, finds
 * which attachments of the active document's project item are absent from the document's real
 * references, collects them in _newAttachments and recreates the IFC attachments. After the
 * command ends, the project view model is updated with the active document's project item.
 */
using ProjectPlugin.Utils;
using PwdiProjectPresentation;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  /// <summary>
  /// Reload Latest Handler
  /// </summary>
  internal class ReloadLatestHandler : CommandHandler
  {
    /// <summary>
    /// Cleared at the start of every WillStart, so it only holds attachments found by the most
    /// recent start.
    /// </summary>
    readonly List<PwdiProject.Attachment> _newAttachments = new List<PwdiProject.Attachment>();

    public override bool? WillStart(object parameter)
    {
      using var _ = new ScopesLogger();

      _newAttachments.Clear();

      // Without a project item for the active document nothing is reloaded; every path returns
      // null.
      PwdiProject.ProjectItem p = Utils.RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document, true, true, false);
      if (null == p)
        return null;

      // The reload happens before references are read and the project item is fetched again, so
      // both reflect the freshly loaded project.
      Application.Instance.ProjectDocument.Reload(true);
      var realAttachments = Utils.ReferenceUtils.GetReferencesForProject(Application.UIApp.ActiveUIDocument.Document, Application.Instance.ProjectDocument.Project);
      //update attachments
      p = Utils.RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document, true, true, false);
      if (null != p && null != p.Attachments && p.Attachments.Any())
      {
        foreach (var reference in p.Attachments.Where(att => null != att.ProjectItem))
        {
          // The mapped path is resolved for each attachment's project item; the result is
          // discarded.
          Application.Instance.ProjectDocument.GetMappedPath(reference.ProjectItem, true, out bool _);
          // An attachment counts as new when no real reference has a project item with the same
          // Id.
          if (reference.ProjectItem != null && !realAttachments.Any(at => at.ProjectItem != null && at.ProjectItem.Id == reference.ProjectItem.Id))
            _newAttachments.Add(reference);
        }
        Utils.ReferenceUtils.RecreateIfcAttachments(Application.Instance.ProjectDocument, p.Attachments, false);
      }  
      return null;
    }
    public override void Ended(object parameter)
    {
      using var _ = new ScopesLogger();
      PwdiProject.ProjectItem p = Utils.RevitUtils.GetProjectItem(Application.UIApp.ActiveUIDocument.Document, true, true, false);
      if (null != Application.Instance.ProjectViewModel)
        Application.Instance.ProjectViewModel.Update(p);      
    }

    public override void Dispose()
    {
    }
  }
}
