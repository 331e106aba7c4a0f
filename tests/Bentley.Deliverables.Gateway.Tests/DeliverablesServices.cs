using System;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Tests;

namespace Bentley.Deliverables.Gateway.Tests
{
    /// <summary>
    /// The services the deliverables library reaches, under one local listener: URL discovery (the setting
    /// Features\Buddi\Uri points at it), the sign-in service (/ims) and the deliverables (WSG) service (/bts); the
    /// signed-in user's refresh token is saved as the sign-in dialog leaves it.
    /// </summary>
    internal static class DeliverablesServices
    {
        public const string ProjectKey = "11111111-2222-3333-4444-555555555555";

        // One listener for the process: the service container (and the discovery address in it) is made once.
        private static readonly LocalHttpServer s_server = Create();

        private static LocalHttpServer Create()
        {
            var server = new LocalHttpServer();
            server.Respond = r => Services(server, r);
            FeatureConfiguration.Register(new Settings { BuddiUri = server.BaseUri.AbsoluteUri });
            return server;
        }

        /// <summary>The services, with the refresh token of a user whom the sign-in service knows saved.</summary>
        public static LocalHttpServer Start()
        {
            new TokenRegistryCache().SaveRefreshToken("refresh-1");
            return s_server;
        }

        private class Settings : RegistryConfigHarvester
        {
            public string BuddiUri;

            public override object GetRegistryValue(string path, string setting, object defaultValue)
            {
                return path.EndsWith(@"\Features\Buddi\") && setting == "Uri" ? BuddiUri : defaultValue;
            }
        }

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
            if (path.StartsWith("/bts/") && path.EndsWith("/BtsSchema/Proj") && !path.Contains(ProjectKey))
            {
                return Tuple.Create(200, @"{""instances"":[]}");
            }
            if (path.StartsWith("/bts/") && path.EndsWith("/BtsSchema/Proj"))
            {
                return Tuple.Create(200, @"{""instances"":[{""instanceId"":""" + ProjectKey + @""",""schemaName"":""BtsSchema"",""className"":""Proj"",""properties"":{},
                    ""relationshipInstances"":[
                      {""className"":""Proj_PckgSubtype"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""aaaaaaaa-0000-0000-0000-000000000001"",""schemaName"":""BtsSchema"",""className"":""PckgSubtype"",""properties"":{""Name"":""Letter"",""PackageType"":3}}},
                      {""className"":""Proj_PckgSubtype"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""aaaaaaaa-0000-0000-0000-000000000002"",""schemaName"":""BtsSchema"",""className"":""PckgSubtype"",""properties"":{""Name"":""Memo"",""PackageType"":3}}}]}]}");
            }
            return Bts?.Invoke(r) ?? Tuple.Create(404, "");
        }

        /// <summary>What a test's deliverables service answers besides the above (null: not found).</summary>
        public static Func<LocalHttpServer.Request, Tuple<int, string>> Bts;

    }
}
