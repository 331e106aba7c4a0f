/*
 * Wraps a project storage HTTP service for one session. Each public method builds a URL from the
 * base address, an endpoint and a query string, then sends one request with the session token and
 * a version-based user agent. The reply is mapped onto a ProjectResult, a status code or
 * deserialized JSON. Create and Push upload a stream as multipart content through HttpClient,
 * while the other calls use HttpWebRequest. Calls are synchronous and independent, and no state
 * but the cached user agent carries between them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net;
using System.IO;
using System.Web.Script.Serialization;
using System.Net.Http;
using System.Net.Http.Headers;


namespace ProjectStorageAPI
{
    public class ProjectStorageClient
    {
        /// <summary>
        /// Read from PROJECT_STORAGE_URL on every access, so a change takes effect on the next
        /// call, with a local fallback when unset. Endpoint paths are appended directly, so the
        /// value needs a trailing slash, as the fallback has.
        /// </summary>
        private static string baseUrl => Environment.GetEnvironmentVariable("PROJECT_STORAGE_URL") ?? "https://localhost:44303/";

        /// <summary>
        /// Supplies the Authorization token; Token is read anew for each request rather than copied
        /// here.
        /// </summary>
        private readonly ISession _session;

        public ProjectStorageClient(ISession session)
        {
            _session = session;
        }
        ///<summary> Создать проект в облаке. Если он уже создан - вернуть состояние и текущую ревизию. </summary>
        public ProjectResult Create(string connectProjectId, Stream projectstream)
        {
            // The project id is appended as is, so for id abc the query becomes ?projectId=abc.
            var url = baseUrl + "api/project/create";
            url += "?projectId=" + connectProjectId;

            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, url);
            // Turns off the Expect: 100-continue header so the body goes out at once instead of
            // waiting for an interim server reply.
            request.Headers.ExpectContinue = false;
            using (var requestContent = new MemoryStream())
            {
                // The whole stream is read from its current position into memory. ToArray gives
                // the content its own byte copy, so disposing the MemoryStream at the end of this
                // block leaves the request intact.
                projectstream.CopyTo(requestContent);
                var multipartContent = new MultipartFormDataContent("----Project");

                var fileContent = new ByteArrayContent(requestContent.ToArray());
                fileContent.Headers.Add("Content-Type", "application/octet-stream");
                
                // The file part goes under form field and file name both set to name, inside the
                // fixed boundary given above.
                multipartContent.Add(fileContent, "name", "name");
                request.Content = multipartContent;
            }

            // A new HttpClient per call, so the default headers added below apply only to this
            // request.
            using (HttpClient client = new HttpClient())
            {
                
                client.DefaultRequestHeaders.Add("Authorization", "Token " + _session.Token);
                client.DefaultRequestHeaders.Add("User-Agent", UserAgent);

                try
                {
                    
                    // Blocking on Result wraps send failures in AggregateException, which the
                    // catch maps to BadRequest; other exception types are not caught here.
                    HttpResponseMessage response = client.SendAsync(request).Result;

                    // Any status other than 200, other success codes included, returns only the
                    // status with no revision.
                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        return new ProjectResult()
                        {
                            Status = response.StatusCode
                        };
                    };

                    JavaScriptSerializer serializer = new JavaScriptSerializer();
                    // On 200 the body is JSON for one Revision, matched to its properties by name.
                    Revision rev = serializer.Deserialize<Revision>(response.Content.ReadAsStringAsync().Result);
                    return new ProjectResult()
                    {
                        Status = response.StatusCode,
                        Revision = rev
                    };
                }
                catch (AggregateException) // Это сработает, НО это не правильный способ отлаживать ваш код
                {
                    // Send failures are reported as BadRequest, the same value a real 400 from the
                    // server gives.
                    return new ProjectResult
                    {
                        Status = HttpStatusCode.BadRequest
                    };
                }
            }

        }

        /// <summary>
        /// Uploads exactly as Create does, adding how and baseRevision to the query; with the
        /// defaults it ends in &amp;how=&amp;baseRevision=, since PushVerbs.No is empty.
        /// </summary>
        public ProjectResult Push(string connectProjectId, Stream projectstream, string verb = PushVerbs.No, string baseRevision = "")
        {
            var url = baseUrl + "api/project/push";
            url += "?projectId=" + connectProjectId;
            url += "&how=" + verb;
            url += "&baseRevision=" + baseRevision;

            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, url);
            request.Headers.ExpectContinue = false;

            using (var requestContent = new MemoryStream())
            {
                projectstream.CopyTo(requestContent);
                var multipartContent = new MultipartFormDataContent("----Project");

                var fileContent = new ByteArrayContent(requestContent.ToArray());
                fileContent.Headers.Add("Content-Type", "application/octet-stream");

                multipartContent.Add(fileContent, "name", "name");
                request.Content = multipartContent;
            }

            using (HttpClient client = new HttpClient())
            {

                client.DefaultRequestHeaders.Add("Authorization", "Token " + _session.Token);
                client.DefaultRequestHeaders.Add("User-Agent", UserAgent);

                try
                {

                    // Same result mapping as Create: non-200 returns only Status, and
                    // AggregateException becomes BadRequest.
                    HttpResponseMessage response = client.SendAsync(request).Result;

                    if (response.StatusCode != HttpStatusCode.OK)
                    {
                        return new ProjectResult()
                        {
                            Status = response.StatusCode
                        };
                    };

                    JavaScriptSerializer serializer = new JavaScriptSerializer();
                    Revision rev = serializer.Deserialize<Revision>(response.Content.ReadAsStringAsync().Result);
                    return new ProjectResult()
                    {
                        Status = response.StatusCode,
                        Revision = rev
                    };
                }
                catch (AggregateException) // Это сработает, НО это не правильный способ отлаживать ваш код
                {
                    return new ProjectResult
                    {
                        Status = HttpStatusCode.BadRequest
                    };
                }
            }
        }

        /// <summary>
        /// Downloads a project version as a stream, with its revision in a response header; for
        /// project p, verb Lock and rev 5 the query is ?projectId=p&amp;how=Lock&amp;rev=5.
        /// </summary>
        public ProjectResult Pull(string connectProjectId, string verb = PullVerbs.No, string rev = "")
        {
            var url = baseUrl + "api/project/pull";
            url += "?projectId=" + connectProjectId;
            url += "&how=" + verb;
            url += "&rev=" + rev;

            // HttpWebRequest's GetResponse throws WebException for error statuses, so 4xx and 5xx
            // replies arrive in the catch block, not in the status check below.
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "GET";
            request.ContentType = "multipart/form-data";
            request.ContentLength = 0;
            request.Accept = "*/*";
            request.UserAgent = UserAgent;
            request.Headers.Add("Authorization", "Token " + _session.Token);

            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    // A non-200 status that does not throw returns null rather than a
                    // ProjectResult, so callers must check for null as well as Status.
                    if (response.StatusCode != HttpStatusCode.OK) return null;
                    // The body is copied out because the response is disposed when this using
                    // block ends; the copy goes to the caller in ProjectData and is not disposed
                    // here.
                    var stream = new MemoryStream();
                    Stream respStream = response.GetResponseStream();
                    if (respStream == null)
                    {
                        return new ProjectResult()
                        {
                            Status = HttpStatusCode.NoContent // Нет содержимого
                        };
                    }
                    respStream.CopyTo(stream);
                    // Rewinds so the caller reads the project from the first byte.
                    stream.Position = 0;
                    JavaScriptSerializer serializer = new JavaScriptSerializer();
                    // The revision is read as JSON from the Revision header, since the body
                    // carries the project data.
                    Revision rev2 = serializer.Deserialize<Revision>(response.Headers.Get("Revision"));

                    return new ProjectResult()
                    {
                        ProjectData = stream,
                        Status = response.StatusCode,
                        Revision = rev2
                    };
                }
            }
            catch (WebException ex) // Это сработает, НО это не правильный способ отлаживать ваш код
            {
                // ProtocolError means the server sent an error status, which is passed back;
                // timeouts, connection failures and errors without a response fall through to
                // BadRequest.
                if (ex.Status == WebExceptionStatus.ProtocolError)
                {
                    var response = ex.Response as HttpWebResponse;
                    if (response != null)
                    {
                        return new ProjectResult()
                        {
                            Status = response.StatusCode
                        };
                    }
                }
            }
            return new ProjectResult
            {
                Status = HttpStatusCode.BadRequest
            };
        }

        /// <summary>
        /// Sends an empty POST and returns the server's status; error statuses come back through
        /// the WebException branch, and failures with no response give BadRequest.
        /// </summary>
        public HttpStatusCode Free(string connectProjectId)
        {
            var url = baseUrl + "api/project/free";
            url += "?projectId=" + connectProjectId;

            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "multipart/form-data";
            request.ContentLength = 0;
            request.Accept = "*/*";
            request.UserAgent = UserAgent;
            request.Headers.Add("Authorization", "Token " + _session.Token);

            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                   return response.StatusCode;
                }
            }
            catch (WebException ex) // Это сработает, НО это не правильный способ отлаживать ваш код
            {
                if (ex.Status == WebExceptionStatus.ProtocolError)
                {
                    var response = ex.Response as HttpWebResponse;
                    if (response != null)
                        return response.StatusCode;
                }
                return HttpStatusCode.BadRequest;
            }

        }

        /// <summary>
        /// Same request and error mapping as Free, against an endpoint whose path segment is
        /// capitalised as written.
        /// </summary>
        public HttpStatusCode Delete(string connectProjectId)
        {
            var url = baseUrl + "api/project/Delete";
            url += "?projectId=" + connectProjectId;

            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "multipart/form-data";
            request.ContentLength = 0;
            request.Accept = "*/*";
            request.UserAgent = UserAgent;
            request.Headers.Add("Authorization", "Token " + _session.Token);

            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    return response.StatusCode;
                }
            }
            catch (WebException ex) // Это сработает, НО это не правильный способ отлаживать ваш код
            {
                if (ex.Status == WebExceptionStatus.ProtocolError)
                {
                    var response = ex.Response as HttpWebResponse;
                    if (response != null)
                        return response.StatusCode;
                }
                return HttpStatusCode.BadRequest;
            }

        }

        /// <summary>
        /// Fetches the revision list as UTF-8 JSON. A non-200 status, a missing stream and any
        /// WebException, error statuses included, all return null, so null alone does not say which
        /// failure occurred.
        /// </summary>
        public List<Revision> GetRevisions(string connectProjectId)
        {
            var url = baseUrl + "api/project/revisions";
            url += "?projectId=" + connectProjectId;

            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "GET";
            request.ContentType = "multipart/form-data";
            request.ContentLength = 0;
            request.Accept = "*/*";
            request.UserAgent = UserAgent;
            request.Headers.Add("Authorization", "Token " + _session.Token);

            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK) return null;
                    using (var stream = response.GetResponseStream())
                    {
                        if (stream == null) return null;
                        var reader = new StreamReader(stream, Encoding.UTF8);
                        var text = reader.ReadToEnd();
                        var serializer = new JavaScriptSerializer();
                        // An empty JSON array yields an empty list, distinct from the null failure
                        // result.
                        return serializer.Deserialize<List<Revision>>(text);
                    }
                }
            }
            catch (WebException) // Это сработает, НО это не правильный способ отлаживать ваш код
            {
                return null;
            }

        }

        /// <summary>
        /// Same flow as GetRevisions, but the body is one JSON object mapped onto ProjectInfo;
        /// every failure returns null.
        /// </summary>
        public ProjectInfo GetProjectInfo(string connectProjectId)
        {
            var url = baseUrl + "api/project/info";
            url += "?projectId=" + connectProjectId;

            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "GET";
            request.ContentType = "multipart/form-data";
            request.ContentLength = 0;
            request.Accept = "*/*";
            request.UserAgent = UserAgent;
            request.Headers.Add("Authorization", "Token " + _session.Token);

            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    if (response.StatusCode != HttpStatusCode.OK) return null;
                    using (var stream = response.GetResponseStream())
                    {
                        if (stream == null) return null;
                        var reader = new StreamReader(stream, Encoding.UTF8);
                        var text = reader.ReadToEnd();
                        var serializer = new JavaScriptSerializer();
                        return serializer.Deserialize<ProjectInfo>(text);
                    }
                }
            }
            catch (WebException) // Это сработает, НО это не правильный способ отлаживать ваш код
            {
                return null;
            }

        }

        private static string _userAgent = null;
        private static string UserAgent
        {
            get
            {
                if (_userAgent == null)
                {
                    var version = typeof(ProjectStorageClient).Assembly.GetName().Version;
                    _userAgent = string.Format("Revit Integration {0}", version);
                }
                return _userAgent;
            }
        }
    }

    /// <summary>
    /// Lets callers supply the credential; the client only reads Token and never sets it.
    /// </summary>
    public interface ISession
    {
        /// <summary>
        /// Sent in every request as the Authorization header value Token, a space, then this
        /// string.
        /// </summary>
        string Token { get; }
    }
}
