/*
 * Audit record of sharing with a set of users, carrying a comment.
 */
using BRIRIBEX.Audit.Info;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class ShareTransmittal : ICalraLiaEntity
    {
        public string Comment { get; set; }
        public IEnumerable<User> Users { get; set; }
    }
}
