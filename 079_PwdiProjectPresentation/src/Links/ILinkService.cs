/*
 * Declares link operations: reloading attachments, finding and saving masters that link to the
 * given items, and counting usages in active documents.
 */
using System.Collections.Generic;
using PwdiProject;

namespace PwdiProjectPresentation.Links
{
    public interface ILinkService
    {
        bool ReloadLinks(List<Attachment> links);
        List<ProjectItem> GetMastersWithNotSaveLinksTo(List<ProjectItem> linkItems);
        int GetUsagesInActiveDocumentsCount(ProjectItem projectItem);
        List<ProjectItem> SaveMastersWithLinksTo(List<ProjectItem> linkItems);
    }
}
