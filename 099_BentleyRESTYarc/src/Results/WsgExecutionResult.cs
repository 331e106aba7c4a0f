/*
 * Wraps one HTTP exchange as an execution result. Status code, reason phrase, success flag, host,
 * full URL and request body are copied from the response at construction. The body text, the
 * parsed JSON and the typed results are computed only on first access. The typed results come from
 * the caller's lazyInitFunc applied to the raw response content.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Results.Facades;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bentley.REST.Yarc.Results
{
    /// <summary>
    /// Implement IExecutionResult with special constructor
    /// </summary>
    internal class WsgExecutionResult<TResult> : IExecutionResult<TResult> where TResult : IRepositoryEntity
    {
        private readonly Lazy<JToken> m_lazyBody;
        private readonly Lazy<string> m_lazyBodyLiteral;

        public WsgExecutionResult(string requestBody, HttpResponseMessage response, string responseContent, Func<string, IEnumerable<TResult>> lazyInitFunc)
        {
            IsSuccess = response.IsSuccessStatusCode;
            ResponsePhrase = response.ReasonPhrase;
            StatusCode = response.StatusCode;
            // response.RequestMessage must be set, because host and URL are read from its request
            // URI.
            HostName = response.RequestMessage.RequestUri.Host;
            FullUrl = response.RequestMessage.RequestUri.AbsoluteUri;
            RequestBody = requestBody;

            m_lazyBodyLiteral = new Lazy<string>(() =>
            {
                using (StringReader reader = new StringReader(responseContent))
                {
                    return reader.ReadToEnd();
                }
            });

            m_lazyBody = new Lazy<JToken>(() =>
            {
                using (StringReader reader = new StringReader(responseContent))
                using (JsonReader jsonReader = new JsonTextReader(reader))
                {
                    try
                    {
                        // Content that is not valid JSON makes Body return null instead of
                        // throwing.
                        return JToken.Load(jsonReader);
                    }
                    catch (JsonReaderException)
                    {
                        return null;
                    }
                }
            });

            // lazyInitFunc is not called until Results is first enumerated, and through the facade
            // it runs at most once, even if Results is enumerated repeatedly.
            Results = new LazyResultsFacade<TResult>(() =>
            {
                return lazyInitFunc(responseContent);
            });
        }

        public JToken Body
        {
            get { return m_lazyBody.Value; }
        }

        public string BodyLiteral
        {
            get { return m_lazyBodyLiteral.Value; }
        }

        public string RequestBody { get; }

        public bool IsSuccess { get; }

        public string ResponsePhrase { get; }

        public HttpStatusCode StatusCode { get; }

        public string HostName { get; }

        public string FullUrl { get; }

        public IEnumerable<TResult> Results { get; }
    }
}
