/*
 * Deserialization target for a list response whose "instances" array becomes a list of
 * ProjectInstance; the list stays null if the key is absent.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ProjectInstanceList
    {
        private List<ProjectInstance> pInstances;

        [DataMember(Name = "instances")]
        public List<ProjectInstance> Instances
        {
            get { return pInstances; }
            set { pInstances = value; }
        }
    }
}
