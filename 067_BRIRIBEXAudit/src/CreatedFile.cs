/*
 * Audit record of a newly created file: its location, name, optional type, size, source and
 * revision.
 */
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    public class CreatedFile :  IBtsAuditEntity
    {
        public System.Guid Id { get; set; }
        public string Url { get; set; }
        public string Name { get; set; }
        public FileType? Type { get; set; }
        public long Size { get; set; }
        public FileSourceType SourceType { get; set; }
        public int Revision { get; set; }
    }
}
