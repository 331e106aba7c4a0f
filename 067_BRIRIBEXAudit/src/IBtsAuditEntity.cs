namespace BRIRIBEX.Audit
{
    // Marker of an audit record type: AuditDataDeserializer finds the record types by this interface's name.
    public interface IBtsAuditEntity
    {
    }
}
