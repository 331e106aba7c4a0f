using ProtoBuf;
using System;
using System.Runtime.Serialization;

namespace Bentley.SES.ApiContracts.Core
{
    /// <summary>
    /// Represents an Ultimate
    /// </summary>
    [Serializable]
    [DataContract]
    [ProtoContract]
    public class Ultimate
    {
        /// <summary>
        /// SAP Id 
        /// </summary>
        [DataMember]
        [ProtoMember(1)]
        public long SapId { get; set; }
        /// <summary>
        /// Country
        /// </summary>
        [DataMember]
        [ProtoMember(2)]
        public string? CountryIso { get; set; }
    }
}
