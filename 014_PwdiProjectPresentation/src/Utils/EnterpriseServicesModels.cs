/*
 * Models for the JSON of an instance-based web service. InstanceMoniker identifies an instance by
 * id, schema and class. Instance adds the property bag and eTag, and the wrapper classes mirror
 * the envelopes the service nests them in. ServiceResponse holds the status, the pending response
 * body and an ETag. Its properties parse the body on each access, waiting for the body's task to
 * finish first.
 */
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Threading.Tasks;
using System.Net;

namespace PwdiProjectPresentation.Utils
{
    public class InstanceMoniker
    {
        public string instanceId { get; set; }

        public string schemaName { get; set; }

        public string className { get; set; }
    }

    public class Instance: InstanceMoniker
    {
        public Dictionary<string, object> properties { get; set; }

        public string eTag { get; set; }


    }

    public class ChangeStateInstance: Instance
    {
        public string changeState { get; set; }
    }

    public class ChangeStateMonikerInstance : InstanceMoniker
    {
        public string changeState { get; set; }
    }

    /// <summary>
    /// Lets callers run foreach or LINQ directly over the deserialized "instances" array.
    /// </summary>
    public class InstanceList : IEnumerable<Instance>
    {
        public List<Instance> instances { get; set; }

        public IEnumerator<Instance> GetEnumerator()
        {
            return (IEnumerator<Instance>)instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return (IEnumerator)instances.GetEnumerator();
        }
    }

    public class ChangedInstance
    {
        public string change { get; set; }
        public Instance instanceAfterChange { get; set; }
    }

    public class ChangedInstanceWrapper
    {
        public ChangedInstance changedInstance { get; set; }
    }

    public class InstanceWrapper
    {
        public Instance instance { get; set; }
    }

    public class ServiceResponse
    {
        public HttpStatusCode StatusCode { get; set; }
        /// <summary>
        /// Readers wait on Result until the body has arrived. A faulted task surfaces there as an
        /// AggregateException.
        /// </summary>
        public Task<string> ResponseString { get; set; }



        /// <summary>
        /// Each access parses the body again and returns a new InstanceList.
        /// </summary>
        public InstanceList Instances
        {
            get
            {
                System.Web.Script.Serialization.JavaScriptSerializer Serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
                return Serializer.Deserialize<InstanceList>(ResponseString.Result);
            }
        }

        /// <summary>
        /// Reads the named property of the first instance, turns it to a string, and parses that
        /// string as a JSON array of T. For example, a property holding "[{...},{...}]" gives a
        /// list of two T. No instances makes First throw, and a missing property name throws
        /// KeyNotFoundException.
        /// </summary>
        public List<T> GetQueryResults<T>(string resultPropertyName)
        where T:class
        {
                       
            string g = Instances.First().properties[resultPropertyName].ToString();
            System.Web.Script.Serialization.JavaScriptSerializer Serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
            return Serializer.Deserialize<List<T>>(g);
        }

        /// <summary>
        /// Expects a top-level object with a changedInstance member, and parses the body again on
        /// each access.
        /// </summary>
        public ChangedInstance ChangedInstance
        {
            get
            {
                System.Web.Script.Serialization.JavaScriptSerializer Serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
                return Serializer.Deserialize<ChangedInstanceWrapper>(ResponseString.Result).changedInstance;
            }
        }

        /// <summary>
        /// Set by the caller, not read from the body here.
        /// </summary>
        public string ETag { get; set; }



    }

}
