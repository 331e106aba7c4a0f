using Newtonsoft.Json;

namespace WSGSharp
{
    /// <summary>
    /// A WSG instance with the head data (class, instance id) that came with it.
    /// </summary>
    public interface IWsgEntity
    {
        WsgEntityMetadata Metadata { get; }
    }

    /// <summary>
    /// The head of a WSG instance: everything beside its properties and relationships.
    /// </summary>
    public class WsgEntityMetadata
    {
        [JsonProperty("instanceId")]
        public string InstanceId { get; set; }

        [JsonProperty("className")]
        public string ClassName { get; set; }

        [JsonProperty("schemaName")]
        public string SchemaName { get; set; }
    }

    /// <summary>
    /// Base of WSG entity classes; the parser fills the head from "_Head". The head is no public property,
    /// so that it is neither selected nor sent.
    /// </summary>
    public abstract class WsgEntityBase : IWsgEntity
    {
        [JsonProperty("_Head")]
        private WsgEntityMetadata Head { get; set; }

        WsgEntityMetadata IWsgEntity.Metadata => Head;
    }
}
