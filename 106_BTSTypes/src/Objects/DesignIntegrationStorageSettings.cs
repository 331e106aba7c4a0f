/*
 * Models design-integration storage settings as a JSON entity and creates them through a typed
 * class wrapper. The entity fixes its storage type and carries a
 * DesignIntegrationStorageSettingsInfo payload. The wrapper passes creation on to its generic
 * base.
 */
using BTSTypes.Objects;
using System;

namespace BTSTypes.Objects
{
    [Newtonsoft.Json.JsonObject(Newtonsoft.Json.MemberSerialization.OptIn)]
    public class DesignIntegrationStorageSettings : BtsEntity
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "Type")]
        public BRIRIBEX.Model.Enum.StorageType Type { get; } = BRIRIBEX.Model.Enum.StorageType.DesignIntegration;

        [Newtonsoft.Json.JsonProperty(PropertyName = "Settings")]
        public DesignIntegrationStorageSettingsInfo Settings { get; set; }
    }

    public class DesignIntegrationStorageSettingsClass :
        Class<DesignIntegrationStorageSettings>,
        IDesignIntegrationStorageSettingsClass
    {
        public DesignIntegrationStorageSettingsClass(WSGSharp.Client client, string className) : base(client, className)
        {
        }

        public DesignIntegrationStorageSettings Create(string repository, DesignIntegrationStorageSettings value)
        {
            // The lambda projects only Settings for the base Create, so Type is not part of that
            // projection.
            return base.Create(repository, value, x => new { x.Settings });
        }
    }
}
