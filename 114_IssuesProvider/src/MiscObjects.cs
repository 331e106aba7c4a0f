/*
 * Wraps a server reply: the HTTP status plus a body that arrives as a Task<string>, with typed
 * views that parse that body on demand. Each view blocks on ResponseString.Result and deserializes
 * with a new JavaScriptSerializer on every access. Reading a view twice therefore parses the body
 * twice, and a faulted body task surfaces as an exception from the getter. ResponseError is the
 * shape the error view parses into.
 */
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Web.Script.Serialization;


namespace IssuesProvider
{
    public class IsrResponse
    {
        public HttpStatusCode StatusCode { get; set; }
        public Task<string> ResponseString { get; set; }

        /// <summary>
        /// Wrapper around the response string. Converts the response string to an instance list object
        /// </summary>
        public InstanceList Instances
        {
            get
            {
                var serializer = new JavaScriptSerializer();
                return serializer.Deserialize<InstanceList>(ResponseString.Result);
            }
        }

        /// <summary>
        /// Reads one property from the first instance, converts it to text and parses that text as
        /// a JSON list of T; it throws if there are no instances or the property is absent.
        /// </summary>
        public List<T> GetQueryResults<T>(string resultPropertyName) where T : class
        {
            var resultString = Instances.First().properties[resultPropertyName].ToString();
            var serializer = new JavaScriptSerializer();
            return serializer.Deserialize<List<T>>(resultString);
        }

        /// <summary>
        /// Unwraps the wrapper's changedInstance; CreateIssue reads instanceAfterChange from it
        /// after a Created response.
        /// </summary>
        public ChangedInstance ChangedInstance
        {
            get
            {
                var serializer = new JavaScriptSerializer();
                return serializer.Deserialize<ChangedInstanceWrapper>(ResponseString.Result).changedInstance;
            }
        }

        /// <summary>
        /// Wrapper around the response string. Converts the response string to an InstancesWithRelInstancesList object
        /// </summary>
        public InstancesWithRelInstancesList InstancesWithRelatedInstance
        {
            get
            {
                var serializer = new JavaScriptSerializer();
                return serializer.Deserialize<InstancesWithRelInstancesList>(ResponseString.Result);
            }
        }

        /// Returns the skip token for server side paging requests
        public string SkipToken { get; set; }

        /// <summary>
        /// CreateIssue reads errorMessage from this when the status isn't Created, so it is only
        /// parsed for replies that failed.
        /// </summary>
        public ResponseError AsError
        {
            get
            {
                var serializer = new JavaScriptSerializer();
                return serializer.Deserialize<ResponseError>(ResponseString.Result);
            }
        }

        public string ETag { get; set; }

        public byte[] File { get; set; }

        public System.Windows.Media.Imaging.BitmapImage Image { get; set; }
    }

    public class ResponseError
    {
        public string errorId { set; get; }
        public string errorMessage { set; get; }
        public string errorDescription { set; get; }
    }
}
