// Stand-in for the services that the deliverables connector reaches (servers not here): URL discovery, sign-in and
// the deliverables service, for the tests of the deliverables parts and, through Program.cs, examples/DmsClientHost.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json.Linq;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.Tests;

namespace Bentley.Deliverables.Gateway.Tests
{
    /// <summary>
    /// The services the deliverables library reaches, under one local listener: URL discovery (the setting
    /// Features\Buddi\Uri points at it), the sign-in service (/ims) and the deliverables (WSG) service (/bts), which
    /// answers from the project and the packages it stores; the signed-in user's refresh token is saved as the sign-in
    /// dialog leaves it.
    /// </summary>
    internal static class DeliverablesServices
    {
        public const string ProjectKey = "11111111-2222-3333-4444-555555555555";

        // One listener for the process: the service container (and the discovery address in it) is made once.
        private static LocalHttpServer s_server;

        /// <summary>The services on a free port of this process, with the refresh token of a user whom the sign-in service knows saved.</summary>
        public static LocalHttpServer Start()
        {
            lock (Stored)
            {
                if (s_server == null)
                {
                    s_server = Serve(new LocalHttpServer());
                    FeatureConfiguration.Register(new Settings { BuddiUri = s_server.BaseUri.AbsoluteUri });
                }
            }
            SignIn();
            return s_server;
        }

        /// <summary>The services at the server's address.</summary>
        public static LocalHttpServer Serve(LocalHttpServer server)
        {
            server.Respond = r => Services(server, r);
            return server;
        }

        /// <summary>The user whom the sign-in service knows signed in on this machine: the refresh token saved as the sign-in window leaves it.</summary>
        public static void SignIn()
        {
            new TokenRegistryCache().SaveRefreshToken("refresh-1");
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
                    // the user's refresh token, and the one that the service gave back
                    return r.Body.Contains("refresh_token=refresh-1") || r.Body.Contains("refresh_token=refresh-2")
                        ? Tuple.Create(200, @"{""access_token"":""access-2"",""refresh_token"":""refresh-2"",""token_type"":""Bearer"",""expires_in"":3600}")
                        : Tuple.Create(400, @"{""error"":""invalid_grant""}");
                case "/ims/connect/userinfo":
                    return Tuple.Create(200, @"{""sub"":""user-7"",""email"":""user7@example.test"",""auth_time"":1700000000}");
            }
            return path.StartsWith("/bts/") ? Packages(server, r, path) : Tuple.Create(404, "");
        }

        /// <summary>An instance that the deliverables service stores: its properties and related instances.</summary>
        public class Instance
        {
            public string Id = Guid.NewGuid().ToString();
            public string ClassName;
            public JObject Properties = new JObject();
            public List<Tuple<string, string, Instance>> Related = new List<Tuple<string, string, Instance>>();

            public Instance Relate(string relationship, string direction, Instance related)
            {
                Related.Add(Tuple.Create(relationship, direction, related));
                return this;
            }
        }

        /// <summary>The project that the service knows, with its correspondence subtypes.</summary>
        private static readonly Instance s_project = new Instance { Id = ProjectKey, ClassName = "Proj" }
            .Relate("Proj_PckgSubtype", "forward", new Instance { Id = "aaaaaaaa-0000-0000-0000-000000000001", ClassName = "PckgSubtype", Properties = { ["Name"] = "Letter", ["PackageType"] = 3 } })
            .Relate("Proj_PckgSubtype", "forward", new Instance { Id = "aaaaaaaa-0000-0000-0000-000000000002", ClassName = "PckgSubtype", Properties = { ["Name"] = "Memo", ["PackageType"] = 3 } });

        /// <summary>The outgoing packages that the service stores, by id.</summary>
        public static readonly Dictionary<string, Instance> Stored = new Dictionary<string, Instance>();

        /// <summary>The audit rows that the service keeps for a package, by the package's id, as it sends them.</summary>
        public static readonly Dictionary<string, JArray> Audit = new Dictionary<string, JArray>();

        /// <summary>
        /// The deliverables service's packages: a draft saved (its folders under a root and its recipients), a package
        /// issued through the issue requests that the service knows, a package's audit rows, and a package or its
        /// recipients read with the properties and related instances that the request selects.
        /// </summary>
        private static Tuple<int, string> Packages(LocalHttpServer server, LocalHttpServer.Request r, string path)
        {
            if (path.EndsWith("/$btsbatch"))
            {
                string boundary = r.Body.Substring(0, r.Body.IndexOf('\r')), answer = "";
                foreach (var part in r.Body.Split(new[] { boundary }, StringSplitOptions.RemoveEmptyEntries).Where(p => !p.StartsWith("--")))
                {
                    var line = Regex.Match(part, @"^(\w+) (\S+) HTTP", RegexOptions.Multiline);
                    int body = part.IndexOf("\r\n\r\n", line.Index);
                    var one = Services(server, new LocalHttpServer.Request { Method = line.Groups[1].Value, Path = Uri.UnescapeDataString(line.Groups[2].Value), Body = part.Substring(body + 4).Trim() });
                    answer += boundary + "\r\nContent-Type: application/http; msgtype=response\r\n\r\nHTTP/1.1 " + one.Item1 + " OK\r\nContent-Type: application/json\r\n\r\n" + one.Item2 + "\r\n";
                }
                return Tuple.Create(200, answer + boundary + "--\r\n");
            }
            string query = path.EndsWith("/$query") ? r.Body : r.Path.Substring(path.Length);
            path = path.Replace("/$query", "");
            if (path.EndsWith("/BtsSchema/SaveThisDraft"))
            {
                var request = (JObject)JObject.Parse(r.Body)["instance"];
                var draft = (JObject)request["relationshipInstances"].Single(i => (string)i["className"] == "SaveThisDraft_OP")["relatedInstance"];
                var package = new Instance { ClassName = "OP", Properties = (JObject)draft["properties"] };
                package.Properties["IssueStatus"] = (int)IssueStatus.NotIssued;
                foreach (var related in draft["relationshipInstances"].Where(i => Guid.Parse((string)i["relatedInstance"]["instanceId"]) != Guid.Empty))
                {
                    package.Relate((string)related["className"], (string)related["direction"], new Instance { Id = (string)related["relatedInstance"]["instanceId"], ClassName = (string)related["relatedInstance"]["className"] });
                }
                var root = new Instance { ClassName = "OPFld", Properties = { ["Name"] = package.Properties["Name"], ["Type"] = (int)PackageFolderType.Root } };
                var folders = new Dictionary<string, Instance> { [Guid.Empty.ToString()] = root };
                package.Relate("OP_OPFlds", "forward", root);
                foreach (var folder in request["properties"]["Folders"])
                {
                    folders[(string)folder["Id"]] = new Instance { Id = (string)folder["Id"], ClassName = "OPFld", Properties = { ["Name"] = folder["Name"], ["Type"] = folder["Type"] } };
                }
                foreach (var folder in request["properties"]["Folders"])
                {
                    package.Relate("OP_OPFlds", "forward", folders[(string)folder["Id"]].Relate("OPFld_OPFlds", "forward", folders[(string)folder["ParentId"] ?? Guid.Empty.ToString()]));
                }
                foreach (var recipient in request["properties"]["Recipients"])
                {
                    package.Relate("OP_OPRecps", "forward", new Instance { ClassName = "OPRecip", Properties = {
                        ["RecipientEmail"] = recipient["PersonEmail"], ["UserInfo"] = new JObject { ["Email"] = recipient["PersonEmail"] }, ["Comment"] = recipient["Comment"],
                        ["IsAcknowledgeRequired"] = recipient["IsAcknowledgeRequired"], ["IsResponseRequired"] = recipient["IsResponseRequired"] } });
                }
                lock (Stored) Stored[package.Id] = package;
                return Created("SaveThisDraft", new Instance { ClassName = "SaveThisDraftResp", Properties = { ["PackageId"] = package.Id } });
            }
            if (path.EndsWith("/BtsSchema/Issue"))
            {
                var request = JObject.Parse(r.Body)["instance"]["properties"];
                var package = Stored[(string)request["PackageId"]];
                switch ((IssueRequestType)(int)request["RequestType"])
                {
                    case IssueRequestType.StartIssue:
                        package.Properties["IssueStatus"] = (int)IssueStatus.BeingIssued;
                        break;
                    case IssueRequestType.CheckStatus:
                        // the issuing that a start began has ended by the time its status is asked
                        if ((int)package.Properties["IssueStatus"] == (int)IssueStatus.BeingIssued)
                            package.Properties["IssueStatus"] = (int)IssueStatus.Issued;
                        break;
                    case IssueRequestType.CancelIssuing:
                        package.Properties["IssueStatus"] = (int)IssueStatus.NotIssued;
                        break;
                    case IssueRequestType.TaskResponse:
                        break;
                    default:
                        return Tuple.Create(400, @"{""errorMessage"":""Unknown issue request type " + request["RequestType"] + @"""}");
                }
                return Created("Issue", new Instance { ClassName = "IssueResp", Properties = { ["Tasks"] = new JArray() } });
            }
            if (path.EndsWith("/BtsSchema/GetAudit"))
            {
                Audit.TryGetValue((string)JObject.Parse(r.Body)["instance"]["properties"]["AuditedEntityId"], out var rows);
                return Created("GetAudit", new Instance { ClassName = "GetAuditResp", Properties = { ["Records"] = rows ?? new JArray() } });
            }
            string id = Regex.Match(query, @"\$id eq '([^']*)'").Groups[1].Value, select = Regex.Match(query, @"\$select=(.*?)( & \$|$)").Groups[1].Value;
            IEnumerable<Instance> found = null;
            if (path.EndsWith("/BtsSchema/Proj"))
            {
                found = new[] { s_project }.Where(p => query.Contains("Uri eq '" + p.Id + "'"));
            }
            else if (path.EndsWith("/BtsSchema/OP"))
            {
                found = Stored.Values.Where(p => p.Id == id);
            }
            else if (path.EndsWith("/BtsSchema/OPRecip"))
            {
                var packages = Regex.Matches(Regex.Match(query, @"OP_OPRecps-forward-OP\.\$id (eq '[^']*'|in \[[^\]]*\])").Value, "'([^']*)'").Cast<Match>().Select(m => m.Groups[1].Value);
                found = Stored.Values.Where(p => packages.Contains(p.Id)).SelectMany(p => p.Related).Where(t => t.Item1 == "OP_OPRecps").Select(t => t.Item3);
            }
            return found == null ? Tuple.Create(404, "")
                : Tuple.Create(200, new JObject { ["instances"] = new JArray(found.Select(i => Answer(i, "", select.Split(',')))) }.ToString());
        }

        /// <summary>An instance as the service gives it: the properties and the related instances that the selection names.</summary>
        private static JObject Answer(Instance instance, string path, string[] select)
        {
            var properties = new JObject();
            foreach (var property in instance.Properties.Properties())
            {
                string name = (path == "" ? "" : path + ".") + property.Name;
                if (select.Contains(path == "" ? "*" : path + ".*") || select.Any(s => s == name || s.StartsWith(name + ".")))
                    properties.Add(property.Name, property.Value);
            }
            var related = new JArray();
            foreach (var relation in instance.Related)
            {
                string to = (path == "" ? "" : path + "/") + relation.Item1 + "-" + relation.Item2 + "-" + relation.Item3.ClassName;
                if (select.Any(s => s.StartsWith(to + ".") || s.StartsWith(to + "/")))
                    related.Add(new JObject { ["className"] = relation.Item1, ["schemaName"] = "BtsSchema", ["direction"] = relation.Item2, ["relatedInstance"] = Answer(relation.Item3, to, select) });
            }
            return new JObject { ["instanceId"] = instance.Id, ["schemaName"] = "BtsSchema", ["className"] = instance.ClassName, ["properties"] = properties, ["relationshipInstances"] = related };
        }

        /// <summary>The answer to an operation: the operation's instance with its response.</summary>
        private static Tuple<int, string> Created(string operation, Instance response)
        {
            var created = new Instance { ClassName = operation }.Relate(operation + "_Resp", "forward", response);
            return Tuple.Create(201, new JObject { ["changedInstance"] = new JObject { ["change"] = "Created", ["instanceAfterChange"] = Answer(created, "", new[] { operation + "_Resp-forward-" + response.ClassName + ".*" }) } }.ToString());
        }
    }
}
