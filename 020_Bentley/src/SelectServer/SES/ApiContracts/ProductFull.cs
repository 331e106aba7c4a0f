using System;
using System.Runtime.Serialization;
using ProtoBuf;

namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Product DTO
    /// </summary>
    [Serializable]
    [DataContract]
    [ProtoContract]
    public class ProductFull : Product
    {
        /// <summary>
        /// The product display name
        /// </summary>
        [DataMember]
        [ProtoMember(3)]
        public string? DisplayName { get; set; }
        /// <summary>
        /// The type of the product on-prem/Connect
        /// </summary>
        [DataMember]
        [ProtoMember(4)]
        public string? ProductType { get; set; }
        /// <summary>
        /// The identifier for external services to check entitlement status
        /// </summary>
        [DataMember]
        [ProtoMember(5)]
        public Guid SecurableId { get; set; }
    }
}
