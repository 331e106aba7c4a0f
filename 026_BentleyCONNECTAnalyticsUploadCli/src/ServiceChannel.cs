namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Net;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Calls a service with the security token that a token provider gives for the service's realm.
    /// </summary>
    public class ServiceChannel : WebRequestor
    {
        private readonly ISecurityTokenProvider m_tokenProvider;
        private readonly string m_serviceRealm;
        private ITokenHeader m_lastToken;

        /// <summary>
        /// Constructor.
        /// </summary>
        public ServiceChannel(ISecurityTokenProvider tokenProvider, string serviceRealm)
        {
            m_tokenProvider = tokenProvider;
            m_serviceRealm = serviceRealm;
        }

        /// <summary>
        /// Creates a request that carries the token header.
        /// </summary>
        public override WebRequest MakeRequest(Uri uri, RequestMethod method)
        {
            WebRequest request = base.MakeRequest(uri, method);
            ITokenHeader token = m_tokenProvider.GetServiceSecurityToken(m_serviceRealm);
            m_lastToken = token;
            request.Headers.Add(token.HeaderName, token.HeaderValue);
            request.ContentType = "application/json";
            return request;
        }

        /// <summary>
        /// Gets a JSON object asynchronously.
        /// </summary>
        public void ExecAsyncGet(Uri uri, Action<JObject> onResult, Action<Exception> onError, out Action cancelAction)
        {
            WebRequestHelper.IssueAsyncRequest(this, uri, RequestMethod.Get, null,
                e => { NoteRefusedToken(e); onError(e); },
                response => onResult(JObject.Parse(response)),
                out cancelAction);
        }

        /// <summary>
        /// Sends a request and returns the response text; a refused token is reported to the provider.
        /// </summary>
        internal string ExecSync(Uri uri, RequestMethod method, string body)
        {
            try
            {
                return WebRequestHelper.IssueSyncRequest(this, uri, method, () => body, response => response);
            }
            catch (WebException e)
            {
                NoteRefusedToken(e);
                throw;
            }
        }

        private void NoteRefusedToken(Exception e)
        {
            var response = (e as WebException)?.Response as HttpWebResponse;
            if (response != null && response.StatusCode == HttpStatusCode.Unauthorized && m_lastToken != null)
            {
                m_tokenProvider.TakeNoteOfSuspectedToken(m_serviceRealm, m_lastToken);
            }
        }
    }
}
