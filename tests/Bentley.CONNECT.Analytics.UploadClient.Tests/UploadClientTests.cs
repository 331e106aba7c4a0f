/*
 * Exercises the token providers, the revision capture records and the upload client against a
 * LocalHttpServer, which answers each request with the status and body its lambda picks and keeps
 * the requests it received, so each test checks both what was sent and what came back. The token
 * tests wrap BentleyImsTokenProvider or a counting stub in CachingTokenProvider. That cache holds
 * one header per realm and serves the same header object until its lifetime runs out or the caller
 * reports that very header as suspected. The revision tests check how a row id and a UTC time
 * become an ordinal number, and that records survive JSON. The client tests use a fixed bearer
 * token and check which paths are called and in what order.
 */
using System;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Bentley.ProjectWise.IdentityProviderRP.Core.Tests;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadClient.Tests
{
    public class TokenProviderTests
    {
        [Fact]
        public void ImsProviderAsksTheStsWithBasicCredentialsAndGivesBearerHeader()
        {
            // TestSts issues an assertion for the service user, and the fake STS hands it back
            // inside JSON under RequestedSecurityToken.
            string assertion = new TestSts("local-sts").Issue("svc-user");
            // The handler ignores the request and answers every call with 200 and that JSON, so
            // the request count alone shows whether the cache was used.
            using (var sts = new LocalHttpServer(r => Tuple.Create(200, JsonConvert.SerializeObject(new { RequestedSecurityToken = assertion }))))
            {
                // A ten-minute lifetime keeps the token valid for the second request below, so
                // that request must be served from the cache.
                var provider = new CachingTokenProvider(
                    new BentleyImsTokenProvider(new Uri(sts.BaseUri, "rest/ActiveSTSService/json/IssueEx"), "svc-user", "pa:ss"),
                    TimeSpan.FromMinutes(10));

                // The realm passed here must reach the STS as the AppliesTo field of the JSON
                // body.
                ITokenHeader header = provider.GetServiceSecurityToken("https://analytics.realm/");

                var request = sts.Requests.Single();
                Assert.Equal("POST", request.Method);
                // The password itself holds a colon; the expected header base64-encodes user and
                // password joined by one more colon, exactly as given.
                Assert.Equal("Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("svc-user:pa:ss")), request.Authorization);
                Assert.Equal("https://analytics.realm/", (string)JObject.Parse(request.Body)["AppliesTo"]);
                Assert.Equal("Authorization", header.HeaderName);
                Assert.StartsWith("Bearer ", header.HeaderValue);
                // The bearer value is the base64 of the assertion's UTF-8 bytes, not the raw
                // assertion, so decoding it must give back exactly what the STS returned.
                Assert.Equal(assertion, Encoding.UTF8.GetString(Convert.FromBase64String(header.HeaderValue.Substring("Bearer ".Length))));

                // Same header instance and still a single recorded request: a cache hit makes no
                // network call.
                Assert.Same(header, provider.GetServiceSecurityToken("https://analytics.realm/"));
                Assert.Single(sts.Requests);
            }
        }

        [Fact]
        public void ImsProviderFailsWhenTheStsRefuses()
        {
            // A 401 with an empty body stands for refused credentials.
            using (var sts = new LocalHttpServer(r => Tuple.Create(401, "")))
            {
                // Without the caching wrapper, the failure comes straight from the IMS provider;
                // the listener's base address is used as the endpoint as is.
                var provider = new BentleyImsTokenProvider(sts.BaseUri, "svc-user", "wrong");
                // The refusal surfaces as a WebException rather than as a null header.
                Assert.Throws<System.Net.WebException>(() => provider.GetServiceSecurityToken("https://analytics.realm/"));
            }
        }

        /// <summary>
        /// Counts fetches and suspicion reports; each fetch builds a new header, so tests can tell
        /// headers apart both by identity and by Calls.
        /// </summary>
        private class CountingProvider : ISecurityTokenProvider
        {
            public int Calls;
            public int Suspected;

            public ITokenHeader GetServiceSecurityToken(string serviceRealm)
            {
                Calls++;
                // The third call, for example, gives Id "t3" and value "Bearer 3".
                return new Header { Id = "t" + Calls, HeaderName = "Authorization", HeaderValue = "Bearer " + Calls };
            }

            public void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken)
            {
                Suspected++;
            }
        }

        /// <summary>
        /// Settable header, so a test can build one that looks valid but is not the instance the
        /// cache holds.
        /// </summary>
        private class Header : ITokenHeader
        {
            public string Id { get; set; }
            public string HeaderName { get; set; }
            public string HeaderValue { get; set; }
            public string RefreshToken { get; set; }
        }

        [Fact]
        public void CachingProviderServesTheTokenAgainUntilItIsSuspected()
        {
            var source = new CountingProvider();
            var caching = new CachingTokenProvider(source, TimeSpan.FromMinutes(10));

            var first = caching.GetServiceSecurityToken("realm");
            // Second request for the same realm is the same object, with only one fetch from the
            // source.
            Assert.Same(first, caching.GetServiceSecurityToken("realm"));
            Assert.Equal(1, source.Calls);

            // A different realm misses the cache, which raises the fetch count to 2.
            caching.GetServiceSecurityToken("other realm");
            Assert.Equal(2, source.Calls);

            // A reported header that is not the cached instance is not passed on to the source.
            caching.TakeNoteOfSuspectedToken("realm", new Header { Id = "not the cached one" });
            Assert.Equal(0, source.Suspected);
            // Reporting the cached instance is passed on (Suspected 1) and drops it, so the next
            // request fetches a new header and Calls reaches 3.
            caching.TakeNoteOfSuspectedToken("realm", first);
            Assert.Equal(1, source.Suspected);
            Assert.NotSame(first, caching.GetServiceSecurityToken("realm"));
            Assert.Equal(3, source.Calls);
        }

        [Fact]
        public void CachingProviderAsksAgainOnceTheTokenExpired()
        {
            var source = new CountingProvider();
            // A zero lifetime makes each cached token expired at once, so both requests below go
            // to the source.
            var caching = new CachingTokenProvider(source, TimeSpan.Zero);

            caching.GetServiceSecurityToken("realm");
            caching.GetServiceSecurityToken("realm");

            Assert.Equal(2, source.Calls);
        }
    }

    public class RevisionCaptureTests
    {
        [Fact]
        public void ProjectAdCaptureHoldsTheProjectsAndOrdersByTimeAndRevision()
        {
            Guid ad = Guid.NewGuid(), tms = Guid.NewGuid(), dms = Guid.NewGuid(), owner = Guid.NewGuid();
            var time = new DateTime(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc);

            // The assertions below pin the argument order: ad becomes ObjectId, tms becomes
            // TrGuid, dms becomes PwGuid and owner becomes OwnerGuid; 0x123456 is the capture row
            // id.
            var capture = RevisionCapture.MakeProjectAdCapture(ad, tms, dms, owner, 0x123456, 9, time);

            Assert.Equal("BentleyTransmittals.ProjectAd", capture.Record.Header.ObjectType);
            Assert.Equal(ad, capture.Record.Header.ObjectId);
            Assert.Equal(RevisionRecordOrigin.InsertOperation, capture.Record.Header.RevisionRecordOrigin);
            Assert.Equal(dms, capture.Record.Content.Data["PwGuid"]);
            Assert.Equal(tms, capture.Record.Content.Data["TrGuid"]);
            Assert.Equal(owner, capture.Record.Content.Data["OwnerGuid"]);
            Assert.Equal(0x123456UL, capture.CaptureRowId);
            // The ordinal keeps the time's ticks above the low 20 bits and puts the row id's low
            // 20 bits there: 0x123456 contributes 0x23456, and its 0x100000 bit is dropped.
            Assert.Equal(((ulong)time.Ticks & ~0xfffffUL) | 0x23456UL, capture.OrdinalNumber);
        }

        [Fact]
        public void CaptureRefusesALocalTimestamp()
        {
            // A timestamp of Local kind, which the capture must refuse.
            var header = new RevisionRecordHeader("T", Guid.NewGuid(), 1, 0, new DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Local), RevisionRecordOrigin.Insert);
            // The RevisionCapture constructor rejects it with ArgumentException, even though the
            // content carries no data.
            Assert.Throws<ArgumentException>(() => new RevisionCapture(1, new RevisionRecord(header, new RevisionRecordContent(null, "1.0"))));
        }

        [Fact]
        public void RecordSurvivesTheJsonOfTheQueue()
        {
            var capture = RevisionCapture.MakeProjectOwnerCapture(Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), 5, 0, new DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc));

            // Serializes the record as the queue stores it and reads it back.
            var back = JsonConvert.DeserializeObject<RevisionRecord>(JsonConvert.SerializeObject(capture.Record));

            Assert.Equal("BentleyTransmittals.ProjectOwner", back.Header.ObjectType);
            Assert.Equal(capture.Record.Header.ObjectId, back.Header.ObjectId);
            // Compared as text, because the deserialized value need not have the Guid type that
            // was put in.
            Assert.Equal(capture.Record.Content.Data["PwGuid"].ToString(), back.Content.Data["PwGuid"].ToString());
        }

        [Fact]
        public void SameNamespaceAndIdsGiveTheSameIdentifier()
        {
            var context = Guid.NewGuid();
            // The identifier is deterministic: the same context, namespace and id give equal
            // values, and changing either the id or the context changes it.
            Assert.Equal(UniqueIdentifier.FromNamespaceAndIds(context, "dms_proj", 42), UniqueIdentifier.FromNamespaceAndIds(context, "dms_proj", 42));
            Assert.NotEqual(UniqueIdentifier.FromNamespaceAndIds(context, "dms_proj", 42), UniqueIdentifier.FromNamespaceAndIds(context, "dms_proj", 43));
            Assert.NotEqual(UniqueIdentifier.FromNamespaceAndIds(context, "dms_proj", 42), UniqueIdentifier.FromNamespaceAndIds(Guid.NewGuid(), "dms_proj", 42));
        }
    }

    public class CloudClientTests
    {
        /// <summary>
        /// A provider that is its own header: every request carries "Bearer abc", and suspicion
        /// reports are ignored.
        /// </summary>
        private class FixedToken : ISecurityTokenProvider, ITokenHeader
        {
            public string Id => "1";
            public string HeaderName => "Authorization";
            public string HeaderValue => "Bearer abc";
            public string RefreshToken => "";
            public ITokenHeader GetServiceSecurityToken(string serviceRealm) => this;
            public void TakeNoteOfSuspectedToken(string serviceRealm, ITokenHeader suspectedToken) { }
        }

        [Fact]
        public void ProjectStatusIsTheServicesSpaceOrNoneWhereItDoesNotServeTheProject()
        {
            // Only paths naming project p1 get 200 with a spaceId; every other path gets 404.
            using (var service = new LocalHttpServer(r => r.Path.Contains("/projects/p1/")
                       ? Tuple.Create(200, "{\"spaceId\":\"space-1\"}")
                       : Tuple.Create(404, "")))
            {
                var client = new UploadClient(service.BaseUri, new FixedToken(), null);

                // The space id is read from the JSON; for the unserved project, the 404 comes back
                // as null rather than as an exception.
                Assert.Equal("space-1", client.GetProjectServiceStatus(2350, "p1").SpaceId);
                Assert.Null(client.GetProjectServiceStatus(2350, "p2"));
                Assert.All(service.Requests, r => Assert.Equal("Bearer abc", r.Authorization));
            }
        }

        [Fact]
        public void BlobUploadOpensUploadsAndCommitsTheTransaction()
        {
            // The path ending in /uploads opens a transaction and returns its id and blob URI; any
            // other path, such as the commit, gets empty JSON.
            using (var service = new LocalHttpServer(r => r.Path.EndsWith("/uploads")
                       ? Tuple.Create(200, "{\"id\":\"tx1\",\"blobUri\":\"https://blob.example/c/tx1\"}")
                       : Tuple.Create(200, "{}")))
            {
                var client = new UploadClient(service.BaseUri, new FixedToken(), null);
                Uri uploadedTo = null;

                // The callback receives the blob URI and does the upload itself; the client only
                // opens and commits.
                client.ExecuteBlobUpload(1016, uri => uploadedTo = uri);

                Assert.Equal(new Uri("https://blob.example/c/tx1"), uploadedTo);
                // Exactly two requests, in order: open, then commit under the transaction id
                // returned by the open.
                Assert.Equal(new[] { "/api/products/1016/uploads", "/api/products/1016/uploads/tx1/commit" }, service.Requests.Select(r => r.Path));
            }
        }

        [Fact]
        public void FailedUploadIsNotCommitted()
        {
            // Every path returns the open response, so only the request count shows whether a
            // commit was sent.
            using (var service = new LocalHttpServer(r => Tuple.Create(200, "{\"id\":\"tx1\",\"blobUri\":\"https://blob.example/c/tx1\"}")))
            {
                var client = new UploadClient(service.BaseUri, new FixedToken(), null);

                // The callback's exception reaches the caller unchanged.
                Assert.Throws<InvalidOperationException>(() => client.ExecuteBlobUpload(1016, uri => { throw new InvalidOperationException(); }));

                // Only the open request was made; the commit was skipped after the failed upload.
                Assert.Single(service.Requests);
            }
        }
    }
}
