/*
 * Records item responses imported to a target path.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class ImportResponses : IBtsAuditEntity
    {
        public IEnumerable<ItemResponse> Responses { get; set; }
        public string TargetPath { get; set; }
    }
}
