/*
 * Audit record of a file submitted to a package, holding its file type, package and file IDs, URL
 * and name.
 */
using BRIRIBEX.Model.Enum;
using System;

namespace BRIRIBEX.Audit
{
    public class SubmitFile : ICalraLiaEntity
    {
        public PackageFileType FileType { get; set; }
        public Guid PackageId { get; set; }
        public Guid FileId { get; set; }
        public string Url { get; set; }
        public string Name { get; set; }
    }
}
