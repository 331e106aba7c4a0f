/*
 * A project instance: the instanceId, schemaName, className and eTag members inherited from
 * ProjectInstanceCommon, plus a nested "properties" object.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ProjectInstance : ProjectInstanceCommon
    {
        private ProjectInstanceProperties pProperties;

        [DataMember(Name = "properties")]
        public ProjectInstanceProperties Properties
        {
            get { return pProperties; }
            set { pProperties = value; }
        }
    }
}
