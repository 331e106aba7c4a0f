namespace BRIRIBEX.Audit
{
    // The second name under which the audit record types mark themselves; it extends IBtsAuditEntity so that
    // AuditDataDeserializer finds them as well.
    public interface ICalraLiaEntity : IBtsAuditEntity
    {
    }
}
