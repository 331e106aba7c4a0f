/*
 * Serializes any sequence of instances into the same list-wrapper JSON shape that
 * BaseInstanceAdapter.AsJsonList produces for one instance.
 */
using System.Collections.Generic;
using System.Web.Script.Serialization;

namespace IssuesProvider.IrsModel
{
    public static class InstanceExtenstions
    {
        public static string AsJson(this IEnumerable<Instance> instances)
        {
            var serializer = new JavaScriptSerializer();
            return serializer.Serialize(new InstanceListWrapper() { instances = new InstanceList { instances = new List<Instance>(instances) } });
        }
    }
}
