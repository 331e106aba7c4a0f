using System.Collections.Generic;
using System.Web.Script.Serialization;

namespace PwdiProjectPresentation.Utils
{
    /// <summary>
    /// An instance with the relations to create with it
    /// </summary>
    public class InstanceWithRelations : Instance
    {
        public List<Relation> relationshipInstances { get; set; }
    }

    public class Relation
    {
        public string schemaName { get; set; }

        public string className { get; set; }

        public string direction { get; set; }

        public InstanceMoniker relatedInstance { get; set; }
    }

    public class RequestOptions
    {
        public Dictionary<string, object> CustomOptions { get; set; }
    }

    /// <summary>
    /// A change request of the web service: the instance and the options of the request
    /// </summary>
    public class Request
    {
        public Instance instance { get; set; }

        public RequestOptions requestOptions { get; set; }

        public string AsJson()
        {
            return new JavaScriptSerializer().Serialize(this);
        }
    }
}
