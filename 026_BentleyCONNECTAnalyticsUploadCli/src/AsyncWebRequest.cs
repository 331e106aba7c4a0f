/*
 * Runs one HTTP exchange without blocking. It optionally writes a body to the request stream,
 * fetches the response, reads it into memory in chunks and passes the parsed result to a callback.
 * Most steps start the next one on a new task. The asynchronous callbacks run inside
 * ExceptionTrap, so their errors go to OnFailed, which calls the error callback and closes the
 * response. The IRequestStreamer decides how the body is written and how the buffered response is
 * parsed. Start begins the chain and Cancel aborts the underlying request.
 */
namespace Bentley.CONNECT.Analytics.UploadClient
{

    using System;
    using System.Net;
    using System.Reflection;
    using System.Threading.Tasks;
    using System.IO;

    internal class AsyncWebRequest<TBody, TResp>
    {
        private readonly Action<Exception> m_onError;
        private readonly Action<TResp> m_onResponse;
        private readonly IRequestStreamer<TBody, TResp> m_streamer;
        /// <summary>
        /// OnFailed sets this, and it is checked after the body is written, so a failed write stops
        /// the chain before any response is requested.
        /// </summary>
        public bool m_isFailed = false;

        public WebRequest Request { get; private set; }
        public WebResponse Response { get; private set; }
        public Stream ResponseStream { get; private set; }
        public TBody Body { get; private set; }
        /// <summary>
        /// Chunk buffer for each asynchronous read. A 250-byte body takes at least three reads of
        /// up to 100 bytes each, and then a zero-byte read ends the loop.
        /// </summary>
        private readonly byte[] m_readBuff = new byte[100];
        /// <summary>
        /// Holds the whole response so the streamer parses it only after the last chunk has
        /// arrived.
        /// </summary>
        private readonly MemoryStream m_memoryStream = new MemoryStream();

        public AsyncWebRequest(WebRequest request, IRequestStreamer<TBody, TResp> streamer, TBody body, Action<Exception> onError, Action<TResp> onResponse)
        {
            m_streamer = streamer;
            m_onError = onError;
            m_onResponse = onResponse;
            
            Request = request;
            Body = body;
        }

        public void Cancel()
        {
            // Exceptions from Abort are discarded. A pending asynchronous operation then throws in
            // its End call inside a trapped callback, and that exception is routed to OnFailed.
            try
            {
                Request.Abort();
            }
            catch (Exception)
            {
            }
        }

        private void Cleanup()
        {
            // The properties are cleared before anything is closed, so a repeated call (for
            // example OnFailed after OnDone) finds nothing left to close.
            WebResponse tempResponse = Response;
            Response = null;

            Stream tempResponseStream = ResponseStream;
            ResponseStream = null;

            if (tempResponseStream != null)
            {
                tempResponseStream.Close();
            }

            if (tempResponse != null)
            {
                tempResponse.Close();
            }
        }

        private void OnFailed(Exception exception)
        {
            if (!m_isFailed)
            {
                m_isFailed = true;
            }
            
            // Exceptions from the error callback and from Cleanup are swallowed, so OnFailed
            // itself does not throw.
            ExceptionTrap.Execute(
                e => { },
                () => m_onError(exception)
                );

            ExceptionTrap.Execute(
                e => { },
                () => Cleanup());
        }

        private void OnDone(HttpStatusCode code, TResp responsBody)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).debug("AsyncWebRequest {0} completed with code {1}",
                this.Request.RequestUri, code);

            Cleanup();

            // Status codes of 300 or more are reported as failures, with the numeric status cast
            // into the exception's status field.
            if (code >= HttpStatusCode.MultipleChoices)
            {
                OnFailed(new WebException("Unexpected response", (WebExceptionStatus)code));
            }

            ExceptionTrap.Execute(
                e => OnFailed(e),
                () => m_onResponse(responsBody));
        }

        public void Start()
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).debug("AsyncWebRequest is starting a request to {0}", this.Request.RequestUri);
            // A body equal to default(TBody), which is null for reference types such as string,
            // skips the request-stream phase and goes straight to the response.
            if (!object.Equals(Body, default(TBody)))
            {
                Task.Factory.StartNew(() => BeginSupplyRequestStream());
            }
            else
            {
                Task.Factory.StartNew(() => Request.BeginGetResponse(this.FinishGetResponse, Request));
            }
        }

        private void BeginGetResponse()
        {
            ExceptionTrap.Execute(
                e => OnFailed(e),
                () => Request.BeginGetResponse(this.FinishGetResponse, Request));
        }

        private void FinishGetResponse(IAsyncResult asyncResult)
        {
            ExceptionTrap.Execute(
                e => OnFailed(e),
                () =>
                {
                    TResp responseBody = default(TResp);
                    // For HTTP requests, EndGetResponse throws on error statuses, so those reach
                    // OnFailed. A response that is not an HttpWebResponse is treated as OK.
                    Response = Request.EndGetResponse(asyncResult);
                    HttpWebResponse httpResponse = Response as HttpWebResponse;
                    HttpStatusCode code = httpResponse != null
                        ? httpResponse.StatusCode
                        : HttpStatusCode.OK;

                    ResponseStream = Response.GetResponseStream();

                    if (ResponseStream == null)
                    {
                        OnDone(code, responseBody);
                    }
                    else
                    {
                        // Read everything into memory before first attempt to parse;
                        Task.Factory.StartNew(() => ResponseStream.BeginRead(m_readBuff, 0, m_readBuff.Length, ContinueGetResponseStream, null));
                    }
                });
        }

        private void ContinueGetResponseStream(IAsyncResult asyncResult)
        {
            ExceptionTrap.Execute(
                e => OnFailed(e),
                () =>
                {
                    int read = ResponseStream.EndRead(asyncResult);
                    if (read == 0)
                    {
                        // End of stream reached; Parse stream as a response body
                        m_memoryStream.Seek(0, SeekOrigin.Begin);

                        TResp responseBody;
                        // The buffer is disposed after parsing, so one instance can read only one
                        // response.
                        using (m_memoryStream)
                        {
                            responseBody = m_streamer.ReadResponse(m_memoryStream);
                        }


                        OnDone(HttpStatusCode.OK, responseBody);
                    }
                    else
                    {
                        // save response and continue read
                        m_memoryStream.Write(m_readBuff, 0, read);
                        Task.Factory.StartNew(() => ResponseStream.BeginRead(m_readBuff, 0, m_readBuff.Length, ContinueGetResponseStream, null));
                    }
                });
        }

        private void FinishSupplyRequestStream(IAsyncResult asyncResult)
        {
            ExceptionTrap.Execute(
                e => OnFailed(e),
                () =>
                {
                    // Disposing the request stream completes the body, and only after that is the
                    // response requested.
                    using (var requestStream = Request.EndGetRequestStream(asyncResult))
                    {
                        m_streamer.WriteBody(Body, requestStream);
                    }
                });

            if (m_isFailed)
            {
                return;
            }

            Task.Factory.StartNew(() => BeginGetResponse());
        }
        
        public void BeginSupplyRequestStream()
        {
            ExceptionTrap.Execute(
                e => OnFailed(e),
                () => Request.BeginGetRequestStream(this.FinishSupplyRequestStream, Request));
        }
    }
}
