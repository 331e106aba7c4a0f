/*
 * Settable holder for a document's project id, name, file path, file name, description and
 * version; the application and department ids are nullable and may stay unset.
 */
namespace Bentley.Deliverables.Common
{
    using System;

    internal class ProjectWiseDocumentProperties
    {
        internal int ProjectId { get; set; }

        internal string Name { get; set; }

        internal string FilePath { get; set; }

        internal string FileName { get; set; }

        internal int? ApplicationId { get; set; }

        internal int? DepartmentId { get; set; }

        internal string Description { get; set; }

        internal string Version { get; set; }
    }
}
