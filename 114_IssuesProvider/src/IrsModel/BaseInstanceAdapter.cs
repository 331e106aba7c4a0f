using System.Collections.Generic;
using System.Web.Script.Serialization;

namespace IssuesProvider.IrsModel
{
    public class BaseInstanceAdapter
    {
        protected Instance _instance;
        /// <summary>
        /// Returns a lightweight object representing a reference to an instance
        /// </summary>
        public InstanceMoniker InstanceMoniker
        {
            get
            {
                if (null == _instance)
                    return null;
                return new InstanceMoniker() { className = _instance.className, instanceId = _instance.instanceId, schemaName = _instance.schemaName };
            }
        }
        public string AsJson()
        {
            var serializer = new JavaScriptSerializer();
            return serializer.Serialize(new InstanceWrapper() { instance = _instance });
        }

        /// <summary>
        /// Overridable method to return a list of items, 
        /// in case the base *is* the only item (not true in ListItem classes)
        /// </summary>
        public virtual string AsJsonList()
        {
            var serializer = new JavaScriptSerializer();
            return serializer.Serialize(new InstanceListWrapper() { instances = new InstanceList() { instances = new List<Instance>() { _instance } } });
        }
        public Instance Instance
        {
            get { return _instance; }
        }
    }
}
