using System;
using Bentley.SES.ApiContracts.Core;
using Bentley.SelectServer.SES.ApiContracts.Protobuf;
using ProtoBuf;

namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// The details about an ultimate's activation key
    /// </summary>
    [ProtoContract]
    public class ActivationKeyInfo
    {
        /// <summary>
        /// The status of the key.
        /// </summary>
        [ProtoMember(1)]
        public ActivationKeyStatus Status { get; set; }
        /// <summary>
        /// The ultimate info.
        /// </summary>
        [ProtoMember(2)]
        public Ultimate? UltimateInfo { get; set; }
        /// <summary>
        /// The key itself.
        /// </summary>
        [ProtoMember(3)]
        public string? ActivationKey { get; set; }
        /// <summary>
        /// The source of the key.
        /// </summary>
        [ProtoMember(4)]
        public KeySource Source { get; set; }
        /// <summary>
        /// The group ID associated with this activation key (if any).
        /// </summary>
        [ProtoMember(5)]
        public Guid? EntitlementGroup { get; set; }
        /// <summary>
        /// The date at which the key expires.
        /// </summary>
        public DateTime? ExpiryDate
        {
            get
            {
                return ExpiryDateSerialized == null ? null : ProtobufUtilities.ToDateTime(ExpiryDateSerialized.Value);
            }
            set
            {
                ExpiryDateSerialized = value == null ? null : ProtobufUtilities.ConvertDateTime(value.Value);
            }
        }
        /// <inheritdoc cref="ExpiryDate"/>
        [ProtoMember(6)]
        public long? ExpiryDateSerialized { get; set; }
        /// <summary>
        /// The non-user-editable name of the key.
        /// </summary>
        [ProtoMember(7)]
        public string? KeyName { get; set; }
        /// <summary>
        /// The type of key (trial, maintenance, commercial, etc.)
        /// </summary>
        [ProtoMember(8)]
        public string? KeyType { get; set; }
        /// <summary>
        /// Whether this key can be deleted.
        /// </summary>
        [ProtoMember(9)]
        public bool AllowDelete { get; set; }
        /// <summary>
        /// Whether the expiry date for this key can be modified.
        /// </summary>
        [ProtoMember(10)]
        public bool AllowSetExpiry { get; set; }
        /// <summary>
        /// Whether the key name for this key can be modified.
        /// </summary>
        [ProtoMember(11)]
        public bool AllowSetKeyName { get; set; }
        /// <summary>
        /// The date at which the key was created.
        /// </summary>
        public DateTime CreatedOn
        {
            get => ProtobufUtilities.ToDateTime(CreatedOnSerialized);
            set => CreatedOnSerialized = ProtobufUtilities.ConvertDateTime(value);
        }
        /// <inheritdoc cref="CreatedOn"/>
        [ProtoMember(12)]
        public long CreatedOnSerialized { get; set; }
        /// <summary>
        /// The last date at which the key was modified.
        /// </summary>
        public DateTime LastUpdated
        {
            get => ProtobufUtilities.ToDateTime(LastUpdatedSerialized);
            set => LastUpdatedSerialized = ProtobufUtilities.ConvertDateTime(value);
        }
        /// <inheritdoc cref="LastUpdated"/>
        [ProtoMember(13)]
        public long LastUpdatedSerialized { get; set; }
    }
}
