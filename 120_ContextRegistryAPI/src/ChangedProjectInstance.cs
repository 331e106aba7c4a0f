/*
 * Data contract pairing a change string with the project instance as it stands after that change;
 * the Change text is stored as received and not interpreted here.
 */
using System.Runtime.Serialization;

namespace ContextRegistryAPI
{
    [DataContract]
    class ChangedProjectInstance
    {
        private string pChange;
        private ProjectInstance pInstance;

        [DataMember(Name = "change")]
        public string Change
        {
            get { return pChange; }
            set { pChange = value; }
        }

        [DataMember(Name = "instanceAfterChange")]
        public ProjectInstance Instance
        {
            get { return pInstance; }
            set { pInstance = value; }
        }
    }
}
