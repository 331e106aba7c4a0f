/*
 * These types give the shapes of instances exchanged as JSON, with helpers that serialise them
 * through JavaScriptSerializer and read typed values from their property dictionaries.
 * InstanceMoniker carries the class, schema and id that identify an instance, and Instance adds
 * the property bag and eTag. The derived types add a change state or relationship lists. The
 * wrapper and list types set the JSON nesting: a single instance goes under an "instance" member
 * and a list goes under "instances". InstanceAdapterBase holds one Instance for subclasses such as
 * IssueData, which expose typed views over its properties.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web.Script.Serialization;

namespace ProjectWise.Integrations.Common.IRS
{
    public class InstanceAdapterBase
    {
        /// <summary>
        /// Set by subclasses and may be null; InstanceMoniker then returns null, and the JSON
        /// methods serialise a wrapper that holds null.
        /// </summary>
        protected Instance _instance;

        /// <summary>
        /// Builds a new moniker on every call and copies only the class, schema and id, so changes
        /// to the result do not reach the instance.
        /// </summary>
        public InstanceMoniker InstanceMoniker
        {
            get
            {
                return _instance == null
                    ? null
                    : new InstanceMoniker
                    {
                        className =  _instance.className,
                        instanceId = _instance.instanceId,
                        schemaName = _instance.schemaName
                    };
            }
        }

        public string AsJson()
        {
            var jsonSer = new JavaScriptSerializer();
            return jsonSer.Serialize(new InstanceWrapper() { instance = _instance});
        }

        /// <summary>
        /// Wraps the single held instance in a one-element list, giving the same nesting as the
        /// IEnumerable AsJson extension below.
        /// </summary>
        public virtual string AsJsonList()
        {
            var jsonSer = new JavaScriptSerializer();
            return jsonSer.Serialize(new InstanceListWrapper() { instances = new InstanceList() { instances = new List<Instance>() { _instance } } });
        }

        public Instance Instance => _instance;
    }

    public static class InstanceExtenstions
    {
        /// <summary>
        /// Copies the sequence into a new list, so it is enumerated once, at the call; a null
        /// sequence makes the List constructor throw ArgumentNullException.
        /// </summary>
        public static string AsJson(this IEnumerable<Instance> instances)
        {
            var jsonSer = new JavaScriptSerializer();
            return jsonSer.Serialize(new InstanceListWrapper(){instances = new InstanceList(){instances = new List<Instance>(instances)}});
        }
    }

    public class BasicPropsWrapper {
        /// <summary>
        /// Returns the value only when it is a boxed int. A missing key, or any other type
        /// including long or double, gives -1, so a stored -1 and a missing key give the same
        /// result.
        /// </summary>
        protected int GetInt(Dictionary<string, object> props, string key)
        {
            object valObj;
            if (props.TryGetValue(key, out valObj))
            {
                try
                {
                    return (int) valObj;
                }
                catch{}
            }
            return -1;
        }

        /// <summary>
        /// Missing keys and non-string values both give null.
        /// </summary>
        protected string GetValue(Dictionary<string, object> props, string key)
        {
            object valObj;
            if (props.TryGetValue(key, out valObj))
            {
                return valObj as string;
            }
            return null;
        }

        /// <summary>
        /// Copies any IEnumerable value into a list of objects; a string value also qualifies and
        /// yields its characters. Missing or non-enumerable values give null.
        /// </summary>
        protected List<object> GetCollection(Dictionary<string, object> props, string key)
        {
            object valObj;
            if (props.TryGetValue(key, out valObj))
            {
                var enumerable = valObj as IEnumerable;
                if (enumerable != null)
                {
                    var list = new List<object>();
                    foreach(var obj in enumerable)
                    {
                        list.Add(obj);
                    }
                    return list;
                }
            }
            return null;
        }

        /// <summary>
        /// Cast is checked while ToList runs, so any non-string element throws
        /// InvalidCastException; a null collection gives null.
        /// </summary>
        protected List<string> GetStringCollection(Dictionary<string, object> props, string key)
        {
            var collection = this.GetCollection(props, key);
            if (collection != null)
            {
                return collection.Cast<string>().ToList();
            }
            return null;
        }
    }

    public class InstanceMoniker 
    {
        public string instanceId { get; set; }
        public string schemaName { get; set;  }
        public string className  { get; set;  }
    }

    public class Instance : InstanceMoniker
    {
        public Dictionary<string, object> properties {get;set;}
        public string eTag { get; set; }

        /// <summary>
        /// Compares only the class name, using string equality, which is ordinal and
        /// case-sensitive.
        /// </summary>
        public bool IsIssue(string issueClassName )
        {
            return className == issueClassName;
        }

        public IssueData AsIssue()
        {
            return new IssueData(this);
        }

        public string AsJson()
        {
            var jsonSer = new JavaScriptSerializer();
            return jsonSer.Serialize(new InstanceWrapper() { instance = this});
        }

        /// <summary>
        /// props must contain an "id" key or KeyNotFoundException is thrown; that value's ToString
        /// becomes instanceId. The dictionary itself is stored, not copied.
        /// </summary>
        public static Instance FromPropertiesWithId(string className, string schemaName, Dictionary<string,object> props)
        {
            return new Instance() {
                className = className,
                schemaName =  schemaName,
                properties = props,
                instanceId = props["id"].ToString(),
            };
        }
    }

    public class NewInstance : Instance {

        public string changeState { get; set;}
    }

    public class NewInstanceWithRelations : NewInstance {
        public List<Relation> relationshipInstances { get; set; }
    }
    
  public class InstanceWithRelations : Instance
    {
        public List<Relation> relationshipInstances { get; private set; }

        /// <summary>
        /// Copies the identity and shares the same properties dictionary. eTag is not carried over,
        /// and the relation list starts empty because its setter is private.
        /// </summary>
        public static InstanceWithRelations FromInstance(Instance inst)
        {
            return new InstanceWithRelations() {
                className = inst.className,
                schemaName = inst.schemaName,
                properties = inst.properties,
                instanceId = inst.instanceId,
                relationshipInstances = new List<Relation>()
            };
        }
    }

    public class InstanceWithRelatedInstance : Instance
    {
        public List<RelatedInstance> relationshipInstances { get; set; }
    }

    /// <summary>
    /// Enumeration goes straight to the instances list, so enumerating before that list is set
    /// throws NullReferenceException; the two list types below behave the same way.
    /// </summary>
    public class InstanceList : IEnumerable<Instance>
    {
        public List<Instance> instances { get; set; }

        public IEnumerator<Instance> GetEnumerator()
        {
            return (IEnumerator<Instance>)this.instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return (IEnumerator)this.instances.GetEnumerator();
        }
    }

    public class InstancesWithRelInstancesList : IEnumerable<InstanceWithRelatedInstance>
    {
        public List<InstanceWithRelatedInstance> instances { get; set; }

        public IEnumerator<InstanceWithRelatedInstance> GetEnumerator()
        {
            return (IEnumerator<InstanceWithRelatedInstance>)this.instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return (IEnumerator)this.instances.GetEnumerator();
        }
    }

    /// <summary>
    /// Gives a single instance its "instance" member in the JSON.
    /// </summary>
    public class InstanceWrapper {
        public Instance instance { get; set; }
    }

    public class InstanceListWrapper {
        public InstanceList instances { get; set; }
    }

    public class InstanceWrapperList : IEnumerable<InstanceWrapper> {
        public List<InstanceWrapper> instances { get; set; }

        public IEnumerator<InstanceWrapper> GetEnumerator()
        {
            return (IEnumerator<InstanceWrapper>)this.instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return (IEnumerator)this.instances.GetEnumerator();
        }
    }

    public class ChangedInstanceWrapper
    {
        public ChangedInstance changedInstance { get; set; }
    }

    public class ChangedInstance
    {
        public string change { get; set; }
        public Instance instanceAfterChange { get; set; }
    }

    public class Relation
    {
        public string schemaName { get; set; }
        
        public string className { get; set; }
        public string direction {get; set; }
        public InstanceMoniker relatedInstance  { get; set; }
    }

    public class RelatedInstance
    {
        public string schemaName { get; set; }
        public string className { get; set; }
        public string direction { get; set; }
        public Instance relatedInstance { get; set; }
    }

}
