/*
 * Forwards to BRIRIBEX.Audit.AuditDataDeserializer.Deserialize unchanged, keeping an obsolete
 * static entry point in the BTSTypes.Audit namespace.
 */
using System;
using BRIRIBEX.Audit;

namespace BTSTypes.Audit
{
    public class AuditDataDeserializer
    {
        [Obsolete("use BTS.Audit.AuditDataDeserializer.Deserialize(dataType, json) directly.")]
        public static object Deserialize(string dataType, string json)
        {
            return BRIRIBEX.Audit.AuditDataDeserializer.Deserialize(dataType, json);
        }
    }
}
