/*
 * Provides a settable ParentFolder and a read-only PresentationPath list of ProjectFolder objects.
 */
using System.Collections.Generic;

namespace PwdiProject
{
    public interface IWithParentFolder
    {
        ProjectFolder ParentFolder { get; set; }
        List<ProjectFolder> PresentationPath { get; }
    }

}
