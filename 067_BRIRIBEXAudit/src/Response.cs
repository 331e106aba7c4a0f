/*
 * Audit record of a package response: per-item responses, an optional pending count and date, an
 * advisory flag, and the users acted for. OnBehalfOfUsersInfo starts as an empty list; UserInfo is
 * obsolete and omitted from the JSON when null.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class Response : ICalraLiaEntity
    {
        public ICollection<ItemResponse> ItemResponses { get; set; }
        public int? PendingResponseCount { get; set; }
        public DateTime? RespondedDate { get; set; }
        public bool IsAdvisory { get; set; }

        [Obsolete]
        [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string UserInfo { get; set; }

        public ICollection<Info.User> OnBehalfOfUsersInfo { get; set; } = new List<Info.User>();
    }
}
