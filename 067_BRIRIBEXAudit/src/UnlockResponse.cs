/*
 * Audit record of unlocking a response on a package item, naming the recipient user.
 */
using BRIRIBEX.Audit.Info;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System;

namespace BRIRIBEX.Audit
{
    public class UnlockResponse : ICalraLiaEntity
    {
        public Guid ResponseId { get; set; }
        public Guid PackageItemId { get; set; }
        public User Recipient { get; set; }
        /// <summary>
        /// Left out of the JSON when null.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        [Obsolete]
        public string RecipientInfo { get; set; }
    }
}
