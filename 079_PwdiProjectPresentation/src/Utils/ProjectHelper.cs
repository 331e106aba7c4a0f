using DmsApi.Storage;
using PwdiProject;

namespace PwdiProjectPresentation.Utils
{
    public static class ProjectHelper
    {
        /// <summary>
        /// Version sequence of a project item: the version number of its DMS document
        /// </summary>
        public static long GetItemVersionSeq(ProjectItem item, DmsDocument doc)
        {
            return doc == null ? item.DmsVersionSeq : doc.VersionNum;
        }
    }
}
