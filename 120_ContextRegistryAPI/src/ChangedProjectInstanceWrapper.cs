/*
 * Outer data contract whose single "changedInstance" member holds a ChangedProjectInstance, so a
 * response of that shape deserializes in one step.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ChangedProjectInstanceWrapper
    {
        private ChangedProjectInstance pInstance;

        [DataMember(Name = "changedInstance")]
        public ChangedProjectInstance Instance
        {
            get { return pInstance; }
            set { pInstance = value; }
        }
    }
}
