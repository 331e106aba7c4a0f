/*
 * Wraps one ProjectInstance under the key "instance", the shape of a request body that carries a
 * single instance.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ProjectInstanceToPost
    {
        private ProjectInstance pInstance;

        [DataMember(Name = "instance")]
        public ProjectInstance Instance
        {
            get { return pInstance;  }
            set { pInstance = value; }
        }

    }
}
