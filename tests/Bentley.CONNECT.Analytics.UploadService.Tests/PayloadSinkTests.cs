/*
 * Runs PayloadSink end to end against one LocalHttpServer that plays three parts: the OAuth token
 * endpoint, the upload service and blob storage. ServiceAuthentication carries a refresh token in
 * JSON. The sink exchanges it for an access token, opens an upload transaction with that token,
 * PUTs the serialized container to the blob URI the service returned, and commits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadClient;
using Newtonsoft.Json.Linq;
using Xunit;
using Bentley.CONNECT.Analytics.UploadClient.Tests;

namespace Bentley.CONNECT.Analytics.UploadService.Tests
{
    public class PayloadSinkTests
    {
        /// <summary>
        /// Minimal upload item whose Name shows up in the uploaded JSON.
        /// </summary>
        private class Item : IUploadItem
        {
            public string Name { get; set; }
            public int GetCount() { return 1; }
        }

        private class Container : IUploadContainer
        {
            public IList<IUploadItem> Items { get; set; }
        }

        [Fact]
        public void PushedItemsGoToTheServicesBlobWithARefreshedToken()
        {
            Uri blob = null;
            using (var service = new LocalHttpServer(r =>
                   {
                       // The token endpoint answers the refresh-token exchange with access token
                       // acc-1.
                       if (r.Path == "/oauth2/token") return Tuple.Create(200, "{\"access_token\":\"acc-1\",\"token_type\":\"Bearer\"}");
                       // Reads blob lazily: it can only be set once the listener's base address is
                       // known.
                       if (r.Path.EndsWith("/uploads")) return Tuple.Create(200, new JObject { ["id"] = "tx1", ["blobUri"] = blob.ToString() }.ToString());
                       // The PUT to the blob and the commit both get 201.
                       return Tuple.Create(201, "{}");
                   }))
            {
                // The service names a blob on the same local listener (path style: account/container/blob).
                blob = new Uri(service.BaseUri, "devaccount/uploads/tx1");

                var auth = new ServiceAuthentication(service.BaseUri, "svc-account", "{\"refresh_token\":\"ref-1\"}");
                var sink = new PayloadSink(service.BaseUri, auth, new AnalyticsSecurityTokenProviderFactory(), 1016);

                // The second argument wraps the pushed items in a container; that container is
                // what is serialized into the PUT body.
                sink.PushItems(new List<IUploadItem> { new Item { Name = "first" } }, items => new Container { Items = items });

                var requests = service.Requests;
                // The token exchange comes first and sends the refresh token from the account
                // JSON.
                Assert.Equal("/oauth2/token", requests[0].Path);
                Assert.Contains("refresh_token=ref-1", requests[0].Body);
                Assert.Contains("grant_type=refresh_token", requests[0].Body);
                // The upload is then opened with the freshly obtained access token.
                Assert.Equal("Bearer acc-1", requests[1].Authorization);
                Assert.Equal("/api/products/1016/uploads", requests[1].Path);
                // The PUT lands on the same listener at the account/container/blob path of the
                // returned URI.
                var put = requests.Single(r => r.Path == "/devaccount/uploads/tx1");
                Assert.Equal("PUT", put.Method);
                Assert.Equal("first", (string)JObject.Parse(put.Body)["Items"][0]["Name"]);
                // The commit is the last request.
                Assert.Equal("/api/products/1016/uploads/tx1/commit", requests.Last().Path);
            }
        }
    }
}
