using System;
using System.Linq;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Tests;
using BRIRIBEX.Model.Enum;
using Xunit;

namespace Bentley.Deliverables.Gateway.Tests
{
    public class TransmittalLibraryTests
    {
        private const string ProjectKey = "11111111-2222-3333-4444-555555555555";

        private class Settings : RegistryConfigHarvester
        {
            public string BuddiUri;

            public override object GetRegistryValue(string path, string setting, object defaultValue)
            {
                return path.EndsWith(@"\Features\Buddi\") && setting == "Uri" ? BuddiUri : defaultValue;
            }
        }

        /// <summary>
        /// The services the library reaches, under one local listener: URL discovery, the sign-in service (/ims) and
        /// the deliverables (WSG) service (/bts).
        /// </summary>
        private static Tuple<int, string> Services(LocalHttpServer server, LocalHttpServer.Request r)
        {
            string ims = server.BaseUri + "ims";
            string path = r.Path.Split('?')[0];
            if (path == "/WebService/GetUrl")
            {
                string name = r.Path.Contains("url=IMSOpenID") ? "ims" : r.Path.Contains("url=BTSSvc.URL") ? "bts/" : "portal/";
                return Tuple.Create(200, LocalHttpServer.BuddiAnswer(server.BaseUri + name));
            }
            switch (path)
            {
                case "/ims/.well-known/openid-configuration":
                    return Tuple.Create(200, $@"{{""issuer"":""{ims}"",""authorization_endpoint"":""{ims}/connect/authorize"",""token_endpoint"":""{ims}/connect/token"",""userinfo_endpoint"":""{ims}/connect/userinfo"",""jwks_uri"":""{ims}/.well-known/jwks""}}");
                case "/ims/.well-known/jwks":
                    return Tuple.Create(200, @"{""keys"":[]}");
                case "/ims/connect/token":
                    return r.Body.Contains("refresh_token=refresh-1")
                        ? Tuple.Create(200, @"{""access_token"":""access-2"",""refresh_token"":""refresh-2"",""token_type"":""Bearer"",""expires_in"":3600}")
                        : Tuple.Create(400, @"{""error"":""invalid_grant""}");
                case "/ims/connect/userinfo":
                    return Tuple.Create(200, @"{""sub"":""user-7"",""email"":""user7@example.test"",""auth_time"":1700000000}");
            }
            if (path.StartsWith("/bts/") && path.EndsWith("/BtsSchema/Proj"))
            {
                return Tuple.Create(200, @"{""instances"":[{""instanceId"":""" + ProjectKey + @""",""schemaName"":""BtsSchema"",""className"":""Proj"",""properties"":{},
                    ""relationshipInstances"":[
                      {""className"":""Proj_PckgSubtype"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""aaaaaaaa-0000-0000-0000-000000000001"",""schemaName"":""BtsSchema"",""className"":""PckgSubtype"",""properties"":{""Name"":""Letter"",""PackageType"":3}}},
                      {""className"":""Proj_PckgSubtype"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""aaaaaaaa-0000-0000-0000-000000000002"",""schemaName"":""BtsSchema"",""className"":""PckgSubtype"",""properties"":{""Name"":""Memo"",""PackageType"":3}}}]}]}");
            }
            return Tuple.Create(404, "");
        }

        [Fact]
        public void TheLibrarySignsInWithTheSavedTokenAndReadsTheProjectsCorrespondenceSubtypes()
        {
            var server = new LocalHttpServer();
            server.Respond = r => Services(server, r);
            FeatureConfiguration.Register(new Settings { BuddiUri = server.BaseUri.AbsoluteUri });
            new TokenRegistryCache().SaveRefreshToken("refresh-1");

            var library = TransmittalLibrary.GetInstance();
            var subtypes = library.GetAvailableGeneralCorrespondenceSubtypes(new LogScope("tests").Start("correspondence subtypes"), ProjectKey);

            Assert.Equal("user7@example.test", library.CurrentUser);
            Assert.Equal(new[] { "Letter", "Memo" }, subtypes.Select(s => s.Name));
            Assert.All(subtypes, s => Assert.Equal(PackageType.Correspondence, s.PackageType));
            var read = server.Requests.Single(r => r.Path.StartsWith("/bts/"));
            Assert.StartsWith("/bts/v2.4/Repositories/" + ProjectKey + "/BtsSchema/Proj?", read.Path);
            Assert.Equal("Bearer access-2", read.Headers["Authorization"]);
            Assert.Equal(server.BaseUri + "portal/", library.UrlProvider.PortalUri);
        }
    }
}
