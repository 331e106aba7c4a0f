/*
 * Posts an OAuth token request to the service's /oauth2/token endpoint on a background thread.
 * Callers pass a form body to GetToken, and the JSON reply or the error goes back through the
 * forwarding delegate given at construction. Neither callback runs on the worker thread.
 */
using System;
using System.Net;

using Bentley.CONNECT.Analytics.UploadClient;
using Newtonsoft.Json.Linq;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
    {
    internal class ConnectionTokenRetriever : WebRequestor
        {
        private readonly Action<Action> m_forwardToUiThread;
        private readonly Uri m_servicePushUri;

        public
            ConnectionTokenRetriever (Uri connectUri, Action<Action> forwardToUiThread)
            {
            m_forwardToUiThread = forwardToUiThread;

            var uriAsString = connectUri.GetLeftPart (UriPartial.Authority);
            
            var connectUri2 = new Uri (uriAsString.EndsWith ("/") ? uriAsString : uriAsString + "/");

            // Where the service endpoint will reside when found
            m_servicePushUri = new Uri (connectUri2.AbsoluteUri + "oauth2/token");
            }

        public override WebRequest MakeRequest (Uri uri, RequestMethod method)
            {
            var webRequest = base.MakeRequest (uri, method);
            // Matches the form-encoded body that callers pass to GetToken.
            webRequest.ContentType = "application/x-www-form-urlencoded";

            return webRequest;
            }

        public void
            GetToken (string load, Action<JObject> onResult, Action<Exception> onError)
            {
            // Returns at once: the delegate runs on a thread-pool thread through BeginInvoke, and
            // both callbacks are wrapped so that they run through m_forwardToUiThread.
            Action continueGetProjectInfo = delegate
                                            {
                ContinueRetrieveContents (load,
                    (contents) => m_forwardToUiThread (() => onResult (contents)),
                    (exception) => m_forwardToUiThread (() => onError (exception)));
                };

            continueGetProjectInfo.BeginInvoke (null, null);
            }

        private
            void ContinueRetrieveContents (string load, Action<JObject> onResult,
            Action<Exception> onError)
            {
            // An exception thrown while starting the POST goes to onError, which here is the
            // forwarding wrapper, so the caller still hears about it on its own thread.
            ExceptionTrap.Execute (
                onError,
                () =>
                    {
                    Action doReductions;

                    WebRequestHelper.IssueAsyncRequest (this, m_servicePushUri, RequestMethod.Post,
                        () => load,
                        onError,
                        strResp => onResult (JObject.Parse (strResp)), out doReductions);
                    });
            }
        }
    }
