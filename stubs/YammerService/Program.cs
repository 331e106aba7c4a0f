// Stand-in for the Yammer service (a server that can't be had here), for the example host of the SharePoint plug-in
// (examples/PluginCAHost): serves the users, groups, uploaded files and messages of a JSON file through the part of
// Yammer's REST API (/api/v1) that the plug-in calls, to the user whose access token the request bears
// ("Authorization: Bearer <token>"; another token is answered 401):
//   GET users/current.json, users/<id>.json, groups/<id>.json, uploaded_files/<id>/download (the file's text),
//   GET messages/in_group/<id>.json (threaded=true: the threads' first messages), messages/in_thread/<id>.json,
//       search.json?search=<text> (the messages whose text holds it): newest first, 20 a page (limit, older_than),
//       with the references of their senders and groups;
//   POST / DELETE messages/liked_by/current.json?message_id=<id>: the user likes / no longer likes the message;
//   POST messages.json {"body", "replied_to_id", "direct_to_user_ids"}: the user's reply, in the replied message's thread.
// A message, user, group or file that the file lacks is answered 404. A change is written back to the file.
//   YammerService.exe <service URL> <data file>
// The data file: { "users": [ { "id", "full_name", "mugshot_url", "access_token" } ], "groups": [ { "id", "full_name" } ],
// "uploaded_files": [ { "id", "name", "content" } ], "messages": [ { "id", "sender_id", "group_id", "thread_id",
// "replied_to_id", "created_at", "body": { "plain" }, "notified_user_ids": [], "liked_by": { "count", "names": [ { "user_id", "full_name" } ] } } ] }
namespace YammerService
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Text;
    using System.Text.RegularExpressions;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    public static class Program
    {
        private const int PageSize = 20;

        public static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: YammerService.exe <service URL> <data file>");
                return 2;
            }
            var service = new Uri(args[0].TrimEnd('/') + "/");
            JObject data = JObject.Parse(File.ReadAllText(args[1]));
            var listener = new HttpListener();
            listener.Prefixes.Add(service.ToString());
            listener.Start();
            Console.WriteLine("Yammer " + service + ": " + data["messages"].Count() + " message(s)");
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                HttpListenerRequest request = context.Request;
                string body = new StreamReader(request.InputStream).ReadToEnd();
                int status = 200;
                object answer;
                try
                {
                    string token = (request.Headers["Authorization"] ?? "").StartsWith("Bearer ") ? request.Headers["Authorization"].Substring(7) : null;
                    JObject user = data["users"].Children<JObject>().FirstOrDefault(u => token != null && (string)u["access_token"] == token);
                    if (user == null)
                    {
                        status = 401;
                        answer = Error("Token not found.");
                    }
                    else
                    {
                        string path = request.Url.AbsolutePath.Substring(service.AbsolutePath.Length - 1);
                        answer = Answer(service, data, user, request.HttpMethod, path, request.QueryString, body, ref status);
                        if (request.HttpMethod != "GET" && status < 300)
                            File.WriteAllText(args[1], data.ToString(Formatting.Indented));
                    }
                }
                catch (Exception e)
                {
                    status = 500;
                    answer = Error(e.Message);
                }
                Console.WriteLine(request.HttpMethod + " " + request.Url.PathAndQuery + ": " + status);
                byte[] bytes = Encoding.UTF8.GetBytes(answer.ToString());
                context.Response.StatusCode = status;
                context.Response.ContentType = answer is JToken ? "application/json; charset=utf-8" : "text/plain; charset=utf-8";
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
            return 0;
        }

        private static object Answer(Uri service, JObject data, JObject user, string method, string path, NameValueCollection query, string body, ref int status)
        {
            Match match;
            if (method == "GET" && path == "/api/v1/users/current.json")
                return User(user);
            if (method == "GET" && (match = Regex.Match(path, @"^/api/v1/(users|groups)/(\w+)\.json$")).Success)
            {
                JObject found = Find(data[match.Groups[1].Value], match.Groups[2].Value);
                return found == null ? NotFound(ref status) : match.Groups[1].Value == "users" ? User(found) : found;
            }
            if (method == "GET" && (match = Regex.Match(path, @"^/api/v1/uploaded_files/(\w+)/download$")).Success)
            {
                JObject file = Find(data["uploaded_files"], match.Groups[1].Value);
                // Yammer's download sends the uploaded file's own bytes, but this stub sends the
                // file's stored "content" string as UTF-8 text/plain.
                return file == null ? NotFound(ref status) : (object)(string)file["content"];
            }
            IEnumerable<JObject> messages = data["messages"].Children<JObject>();
            if (method == "GET" && (match = Regex.Match(path, @"^/api/v1/messages/in_group/(\w+)\.json$")).Success)
            {
                if (Find(data["groups"], match.Groups[1].Value) == null)
                    return NotFound(ref status);
                messages = messages.Where(m => Same(m["group_id"], match.Groups[1].Value)
                    && (query["threaded"] != "true" || Same(m["thread_id"], (string)m["id"])));
                return Page(service, data, messages, query);
            }
            if (method == "GET" && (match = Regex.Match(path, @"^/api/v1/messages/in_thread/(\w+)\.json$")).Success)
            {
                messages = messages.Where(m => Same(m["thread_id"], match.Groups[1].Value)).ToList();
                return messages.Any() ? Page(service, data, messages, query) : NotFound(ref status);
            }
            if (method == "GET" && path == "/api/v1/search.json")
            {
                string text = query["search"] ?? "";
                messages = messages.Where(m => ((string)m["body"]["plain"] ?? "").IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0);
                // Yammer's search answer also lists the users, groups and topics that match, with
                // counts. This stub wraps only the page of matching messages, under "messages".
                return new JObject { ["messages"] = Page(service, data, messages, query) };
            }
            if ((method == "POST" || method == "DELETE") && path == "/api/v1/messages/liked_by/current.json")
            {
                JObject message = Find(data["messages"], query["message_id"]);
                if (message == null)
                    return NotFound(ref status);
                var names = (JArray)message["liked_by"]["names"];
                JToken mine = names.FirstOrDefault(n => Same(n["user_id"], (string)user["id"]));
                if (method == "POST" && mine == null)
                    names.Add(new JObject { ["user_id"] = user["id"], ["full_name"] = user["full_name"] });
                if (method == "DELETE" && mine != null)
                    mine.Remove();
                message["liked_by"]["count"] = names.Count;
                status = method == "POST" ? 201 : 200;
                return "";
            }
            // Yammer's own POST messages.json also starts a new thread, in a group given by
            // group_id, when no replied_to_id is sent. This stub handles replies only, and answers
            // 404 to any post whose replied_to_id is missing or unknown.
            if (method == "POST" && path == "/api/v1/messages.json")
            {
                JObject post = JObject.Parse(body);
                JObject repliedTo = Find(data["messages"], (string)post["replied_to_id"]);
                if (repliedTo == null)
                    return NotFound(ref status);
                var reply = new JObject
                {
                    ["id"] = data["messages"].Max(m => (long)m["id"]) + 1,
                    ["sender_id"] = user["id"],
                    ["group_id"] = repliedTo["group_id"],
                    ["thread_id"] = repliedTo["thread_id"],
                    ["replied_to_id"] = repliedTo["id"],
                    ["created_at"] = DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss +0000", CultureInfo.InvariantCulture),
                    ["body"] = new JObject { ["plain"] = post["body"] },
                    ["notified_user_ids"] = post["direct_to_user_ids"] ?? new JArray(),
                    ["liked_by"] = new JObject { ["count"] = 0, ["names"] = new JArray() },
                };
                ((JArray)data["messages"]).Add(reply);
                status = 201;
                return Page(service, data, new[] { reply }, query);
            }
            return NotFound(ref status);
        }

        /// <summary>A page of messages, newest first, older than older_than, with their senders' and groups' references.</summary>
        private static JObject Page(Uri service, JObject data, IEnumerable<JObject> messages, NameValueCollection query)
        {
            long olderThan;
            int limit;
            List<JObject> older = messages
                .Where(m => !long.TryParse(query["older_than"], out olderThan) || (long)m["id"] < olderThan)
                .OrderByDescending(m => (long)m["id"]).ToList();
            if (!int.TryParse(query["limit"], out limit) || limit <= 0 || limit > PageSize)
                limit = PageSize;
            List<JObject> page = older.Take(limit).ToList();
            var references = new JArray(page.Select(m => (string)m["sender_id"]).Distinct().Select(id => Find(data["users"], id)).Where(u => u != null)
                .Select(u => { JObject r = User(u); r["type"] = "user"; return r; })
                .Concat(page.Select(m => (string)m["group_id"]).Distinct().Select(id => Find(data["groups"], id)).Where(g => g != null)
                .Select(g => { var r = (JObject)g.DeepClone(); r["type"] = "group"; return r; })));
            var messagesOut = new JArray(page.Select(m =>
            {
                var copy = (JObject)m.DeepClone();
                copy["web_url"] = new Uri(service, "messages/" + m["id"]).ToString();
                return copy;
            }));
            return new JObject { ["messages"] = messagesOut, ["references"] = references, ["meta"] = new JObject { ["older_available"] = older.Count > page.Count } };
        }

        private static JObject Find(JToken items, string id)
        {
            return id == null ? null : items.Children<JObject>().FirstOrDefault(item => Same(item["id"], id));
        }

        private static bool Same(JToken value, string id)
        {
            return value != null && value.Type != JTokenType.Null && (string)value == id;
        }

        /// <summary>A user as the service shows it: without the access token.</summary>
        private static JObject User(JObject user)
        {
            var shown = (JObject)user.DeepClone();
            shown.Remove("access_token");
            return shown;
        }

        private static object NotFound(ref int status)
        {
            status = 404;
            return Error("Not found.");
        }

        private static JObject Error(string message)
        {
            return new JObject { ["error"] = new JObject { ["message"] = message } };
        }
    }
}
