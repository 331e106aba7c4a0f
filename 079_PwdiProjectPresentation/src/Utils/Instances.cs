/*
 * Data types for a JSON instance service, bound by JavaScriptSerializer through property names
 * that match the wire keys. An instance is identified by its moniker fields and carries a property
 * map and an eTag. Wrapper types add the outer keys, instance and changedInstance, that the bodies
 * use. BaseInstanceAdapter holds an Instance for subclasses and serializes it wrapped.
 * ServiceResponse holds a pending response body and parses it into instances, query results or a
 * changed instance each time one of those members is read.
 */
using System;
using System.Net;
using System.Linq;
using System.Web.Script.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading.Tasks;

namespace PwdiProjectPresentation.Utils
{
    public class InstanceMoniker
    {
        public String instanceId { get; set; }

        public String schemaName { get; set; }

        public String className { get; set; }
    }

    public class Instance: InstanceMoniker
    {
        public Dictionary<String, object> properties {get;set;}

        public String eTag { get; set; }
    }

    public class ChangeStateInstance : Instance
    {
        public String changeState { get; set; }
    }

    public class ChangeStateMonikerInstance: InstanceMoniker
    {
        public String changeState { get; set; }
    }

    /// <summary>
    /// Lets a deserialized list be used in foreach and LINQ directly; both enumerators come from
    /// the instances list, which is filled from the instances key.
    /// </summary>
    public class InstanceList: IEnumerable<Instance>
    {
        public List<Instance> instances { get; set; }

        public global::System.Collections.Generic.IEnumerator<Instance> GetEnumerator()
        {
            return instances.GetEnumerator();
        }

        global::System.Collections.IEnumerator global::System.Collections.IEnumerable.GetEnumerator()
        {
            return instances.GetEnumerator();
        }
    }

    public class ChangedInstance
    {
        public string change {get;set;}

        public Instance instanceAfterChange {get;set;}
    }

    public class BaseInstanceAdapter
    {
        protected Instance _instance;

        /// <summary>
        /// Returns a fresh moniker that copies only the three identity fields, dropping properties
        /// and eTag; it is null when no instance is held.
        /// </summary>
        public InstanceMoniker InstanceMoniker
        {
            get
            {
                if (_instance == null)
                {
                    return null;
                }

                return new InstanceMoniker()
                {
                    className = _instance.className,
                    instanceId = _instance.instanceId,
                    schemaName = _instance.schemaName
                };
            }
        }

        public String AsJson()
        {
            JavaScriptSerializer javaScriptSerializer = new JavaScriptSerializer();
            // The instance is wrapped so the JSON reads {"instance":{...}} rather than the bare
            // instance object.
            return javaScriptSerializer.Serialize(new InstanceWrapper()
            {
                instance = _instance
            });
        }

        public Instance Instance
        {
            get
            {
                return _instance;
            }
        }
    }

    public class ChangedInstanceWrapper
    {
        public ChangedInstance changedInstance {get;set;}
    }

    public class InstanceWrapper
    {
        public Instance instance {get;set;}
    }

    public class ServiceResponse
    {
        public HttpStatusCode StatusCode{get;set;}

        public Task<string> ResponseString {get;set;}

        /// <summary>
        /// Parses the body anew on every read; ResponseString.Result blocks until the request task
        /// finishes.
        /// </summary>
        public InstanceList Instances {
            get
            {
                JavaScriptSerializer javaScriptSerializer = new JavaScriptSerializer();
                return javaScriptSerializer.Deserialize<InstanceList>(ResponseString.Result);
            }
        }

        /// <summary>
        /// Reads one property of the first returned instance, whose value is itself JSON array
        /// text, and parses that into a typed list. Example: a "rows" property holding text for two
        /// objects yields a List&lt;T&gt; of two items. First() throws when no instance came back.
        /// </summary>
        public List<T> GetQueryResults<T>(String resultPropertyName) where T : class
        {
            var wrapper = Instances.First().properties[resultPropertyName].ToString();

            var serializer = new JavaScriptSerializer();
            return serializer.Deserialize<List<T>>(wrapper);
        }

        /// <summary>
        /// Expects a body of the form {"changedInstance":{...}} and returns the inner object,
        /// parsing again on every read.
        /// </summary>
        public ChangedInstance ChangedInstance {
            get
            {
                JavaScriptSerializer javaScriptSerializer = new JavaScriptSerializer();
                return javaScriptSerializer.Deserialize<ChangedInstanceWrapper>(ResponseString.Result).changedInstance;
            }
        }

        public String ETag {get;set;}
    }
}
