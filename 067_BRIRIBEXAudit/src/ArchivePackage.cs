/*
 * Audit payload that carries only whether a package is archived.
 */
namespace BRIRIBEX.Audit
{
    public class ArchivePackage :  IBtsAuditEntity
    {
        public bool IsArchived { get; set; }
    }
}
