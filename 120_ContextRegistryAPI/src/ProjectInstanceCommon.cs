/*
 * Base data contract with the identifying members shared by project instances, each serialized
 * under its camel-case key.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ProjectInstanceCommon
    {
        private string pInstanceId;
        private string pSchemaName;
        private string pClassName;
        private string pETag;

        [DataMember(Name = "instanceId")]
        public string InstanceId
        {
            get { return pInstanceId; }
            set { pInstanceId = value; }
        }

        [DataMember(Name = "schemaName")]
        public string SchemaName
        {
            get { return pSchemaName; }
            set { pSchemaName = value; }
        }

        [DataMember(Name = "className")]
        public string ClassName
        {
            get { return pClassName; }
            set { pClassName = value; }
        }

        /// <summary>
        /// Holds the entity tag sent with the instance, carried as an opaque string.
        /// </summary>
        [DataMember(Name = "eTag")]
        public string ETag
        {
            get { return pETag; }
            set { pETag = value; }
        }
    }
}
