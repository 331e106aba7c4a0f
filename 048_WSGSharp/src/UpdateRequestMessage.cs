/*
 * Sends an update as a POST, reading the successful response from
 * changedInstance.instanceAfterChange and deserializing it into T through the output tree.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;

namespace WSGSharp
{
    internal class UpdateRequestMessage<T> : SingleItemRequestMessage<T>
    {
        public UpdateRequestMessage(string requestUri, ITreeBuilder outTreeBuilder) 
            : base(HttpMethod.Post, requestUri, outTreeBuilder)
        {
        }

        protected override Func<JObject, JToken> SelectNode => json => json["changedInstance"]["instanceAfterChange"];
    }
}
