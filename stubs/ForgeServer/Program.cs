// Not a host API: a small local stand-in of the cloud web service that 001's Collaboration nodes
// call (token, hubs, projects, folders, items, versions, quality issues). It listens on
// http://127.0.0.1:<port>/ and answers from its own data file (data.json beside it, or the file
// named on its command line), in which every resource is stored as it is served and is linked to
// its hub, parent folder, item or issue container by its relationships or attributes. It issues
// tokens to a known client id and secret, takes only those as bearer tokens until they expire,
// filters lists by filter[field]=value[,value], pages issues by page[limit] and page[offset], and
// applies PATCHes to its issues (in memory: a new start reads the file again).
// Usage: mono ForgeServer.exe [port] [data.json]
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace ForgeServer
{
    public static class Program
    {
        private const int ExpiresIn = 3599;
        private static readonly Dictionary<string, DateTime> Tokens = new Dictionary<string, DateTime>();
        private static readonly string[] ReadOnly = { "container_id", "identifier" };
        private static JObject data;

        private class Failure : Exception
        {
            public readonly int Status;
            public Failure(int status, string message) : base(message) { Status = status; }
        }

        public static void Main(string[] args)
        {
            string port = args.Length > 0 ? args[0] : "8765";
            data = JObject.Parse(File.ReadAllText(args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json")));
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Listening on http://127.0.0.1:" + port + "/");
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                int status;
                JObject answer;
                try { (status, answer) = Answer(context.Request); }
                catch (Failure f) { (status, answer) = (f.Status, Error(f.Message)); }
                catch (Exception ex) { (status, answer) = (400, Error(ex.Message)); }
                byte[] bytes = Encoding.UTF8.GetBytes(answer.ToString());
                context.Response.StatusCode = status;
                context.Response.ContentType = "application/vnd.api+json";
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
                Console.WriteLine(context.Request.HttpMethod + " " + context.Request.RawUrl + " " + status);
            }
        }

        private static (int, JObject) Answer(HttpListenerRequest request)
        {
            string path = request.Url.AbsolutePath.Trim('/');
            string body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            if (request.HttpMethod == "POST" && path == "authentication/v1/authenticate")
                return Authenticate(body.Split('&').Where(p => p.Length > 0).Select(p => p.Split(new[] { '=' }, 2))
                    .ToDictionary(p => Unescape(p[0]), p => p.Length > 1 ? Unescape(p[1]) : ""));
            string bearer = request.Headers["Authorization"] ?? "";
            // A token accepted here opens every route whatever scope it was issued with, and it is
            // found only in this process's memory, so tokens issued before a restart answer 401;
            // the cloud service checks each route's scopes against the token.
            if (!bearer.StartsWith("Bearer ") || !Tokens.TryGetValue(bearer.Substring(7), out DateTime expiry) || expiry < DateTime.UtcNow)
                throw new Failure(401, "The access token is missing, expired or not valid");
            NameValueCollection query = request.QueryString;
            Match m;
            if (request.HttpMethod == "PATCH" && (m = Regex.Match(path, "^issues/v1/containers/([^/]+)/quality-issues/([^/]+)$")).Success)
                return Patch(Issues(m.Groups[1].Value).FirstOrDefault(i => (string)i["id"] == m.Groups[2].Value) ?? throw new Failure(404, "No issue " + m.Groups[2].Value), JObject.Parse(body));
            if (request.HttpMethod != "GET")
                throw new Failure(405, request.HttpMethod + " is not served on " + path);
            if (path == "project/v1/hubs")
                return List(All("hubs"), query);
            if ((m = Regex.Match(path, "^project/v1/hubs/([^/]+)/projects(?:/([^/]+)/topFolders)?$")).Success)
            {
                JObject hub = Find("hubs", m.Groups[1].Value);
                if (!m.Groups[2].Success)
                    return List(All("projects").Where(p => Link(p, "hub") == (string)hub["id"]), query);
                JObject project = Find("projects", m.Groups[2].Value);
                if (Link(project, "hub") != (string)hub["id"])
                    throw new Failure(404, "The project " + project["id"] + " is not in the hub " + hub["id"]);
                return List(Children("folders", Link(project, "rootFolder")), query);
            }
            if ((m = Regex.Match(path, "^data/v1/projects/([^/]+)/folders/([^/]+)/(contents|search|parent)$")).Success)
            {
                JObject folder = InProject(m.Groups[1].Value, Find("folders", m.Groups[2].Value));
                string id = (string)folder["id"];
                switch (m.Groups[3].Value)
                {
                    case "contents": return List(Children("folders", id).Concat(Children("items", id)), query);
                    case "search": return List(ItemsUnder(id).Select(i => Versions(i).FirstOrDefault()).Where(v => v != null), query);
                    default: return One(Find("folders", Link(folder, "parent") ?? throw new Failure(404, "The folder " + id + " is the project's root")));
                }
            }
            if ((m = Regex.Match(path, "^data/v1/projects/([^/]+)/items/([^/]+)(?:/(parent|versions|tip))?$")).Success)
            {
                JObject item = InProject(m.Groups[1].Value, Find("items", m.Groups[2].Value));
                switch (m.Groups[3].Value)
                {
                    case "parent": return One(Find("folders", Link(item, "parent")));
                    case "versions": return List(Versions(item), query);
                    case "tip": return One(Versions(item).FirstOrDefault() ?? throw new Failure(404, "The item " + item["id"] + " has no version"));
                    default: return One(item);
                }
            }
            if ((m = Regex.Match(path, "^issues/v1/containers/([^/]+)/quality-issues$")).Success)
            {
                int limit = int.Parse(query["page[limit]"] ?? "100"), offset = int.Parse(query["page[offset]"] ?? "0");
                if (limit < 1 || limit > 100 || offset < 0)
                    throw new Failure(400, "page[limit] must be 1 to 100 and page[offset] at least 0");
                List<JObject> issues = Filter(Issues(m.Groups[1].Value), query);
                return (200, new JObject
                {
                    ["meta"] = new JObject { ["record_count"] = issues.Count, ["page"] = new JObject { ["offset"] = offset, ["limit"] = limit } },
                    ["data"] = new JArray(issues.Skip(offset).Take(limit)),
                });
            }
            throw new Failure(404, "Nothing is served on " + path);
        }

        /// <summary>A token for a known client; the error body is flat, as the token's caller reads it.</summary>
        private static (int, JObject) Authenticate(Dictionary<string, string> form)
        {
            form.TryGetValue("client_id", out string id);
            form.TryGetValue("client_secret", out string secret);
            form.TryGetValue("grant_type", out string grant);
            if (grant != "client_credentials")
                return (400, new JObject { ["developerMessage"] = "The grant_type must be client_credentials" });
            if (!All("clients").Any(c => (string)c["client_id"] == id && (string)c["client_secret"] == secret))
                return (401, new JObject { ["developerMessage"] = "The client_id and client_secret do not match a client" });
            string token = Guid.NewGuid().ToString("N");
            Tokens[token] = DateTime.UtcNow.AddSeconds(ExpiresIn);
            form.TryGetValue("scope", out string scope);
            return (200, new JObject { ["token_type"] = "Bearer", ["access_token"] = token, ["expires_in"] = ExpiresIn, ["scope"] = scope });
        }

        /// <summary>Sets the issue's attributes that the body names; each must already be there and not be read-only.</summary>
        private static (int, JObject) Patch(JObject issue, JObject body)
        {
            JToken given = body["data"];
            if ((string)given?["type"] != "quality_issues" || (string)given["id"] != (string)issue["id"])
                throw new Failure(409, "The body's data must be of type quality_issues with the issue's id");
            var attributes = (JObject)issue["attributes"];
            List<JProperty> changes = ((JObject)given["attributes"]).Properties().ToList();
            JProperty wrong = changes.FirstOrDefault(p => attributes[p.Name] == null || ReadOnly.Contains(p.Name));
            if (wrong != null)
                throw new Failure(400, "The attribute " + wrong.Name + " cannot be set");
            foreach (JProperty p in changes)
                attributes[p.Name] = p.Value;
            return One(issue);
        }

        private static IEnumerable<JObject> All(string kind) => (data[kind] ?? new JArray()).Children<JObject>();

        private static JObject Find(string kind, string id) =>
            All(kind).FirstOrDefault(r => (string)r["id"] == id) ?? throw new Failure(404, "No " + kind.TrimEnd('s') + " " + id);

        private static string Link(JObject resource, string name) => (string)resource.SelectToken("relationships." + name + ".data.id");

        private static IEnumerable<JObject> Children(string kind, string folder) => All(kind).Where(r => Link(r, "parent") == folder);

        private static IEnumerable<JObject> ItemsUnder(string folder) =>
            Children("items", folder).Concat(Children("folders", folder).SelectMany(f => ItemsUnder((string)f["id"])));

        /// <summary>The item's versions, the latest first.</summary>
        private static List<JObject> Versions(JObject item) =>
            All("versions").Where(v => Link(v, "item") == (string)item["id"]).OrderByDescending(v => (int)v["attributes"]["versionNumber"]).ToList();

        /// <summary>The issues of a project's issue container.</summary>
        private static IEnumerable<JObject> Issues(string container)
        {
            if (!All("projects").Any(p => Link(p, "issues") == container))
                throw new Failure(404, "No issue container " + container);
            return All("issues").Where(i => (string)i["attributes"]["container_id"] == container);
        }

        /// <summary>The folder or item, when its folders lead up to the project's root folder.</summary>
        private static JObject InProject(string projectId, JObject resource)
        {
            string root = Link(Find("projects", projectId), "rootFolder");
            for (JObject r = resource; r != null; r = Link(r, "parent") is string parent ? Find("folders", parent) : null)
                if ((string)r["id"] == root)
                    return resource;
            throw new Failure(404, resource["id"] + " is not in the project " + projectId);
        }

        /// <summary>The resources whose field (id, type or an attribute's dotted path) is one of the filter's values.</summary>
        private static List<JObject> Filter(IEnumerable<JObject> resources, NameValueCollection query)
        {
            List<JObject> kept = resources.ToList();
            foreach (string key in query.AllKeys.Where(k => k != null && k.StartsWith("filter[") && k.EndsWith("]")))
            {
                string field = key.Substring(7, key.Length - 8);
                string[] values = query[key].Split(',');
                kept = kept.Where(r => values.Contains((string)(field == "id" || field == "type" ? r[field] : r["attributes"]?.SelectToken(field)))).ToList();
            }
            return kept;
        }

        /// <summary>
        /// Every match is answered in one response with no links or page data, and page parameters
        /// are not read on these lists, unlike the service's data routes, which split long lists
        /// into pages and link the next one.
        /// </summary>
        private static (int, JObject) List(IEnumerable<JObject> resources, NameValueCollection query) =>
            (200, new JObject { ["jsonapi"] = new JObject { ["version"] = "1.0" }, ["data"] = new JArray(Filter(resources, query)) });

        private static (int, JObject) One(JObject resource) => (200, new JObject { ["jsonapi"] = new JObject { ["version"] = "1.0" }, ["data"] = resource });

        /// <summary>An error body: the message for the callers that read developerMessage and for those that read errors[0].</summary>
        private static JObject Error(string message) => new JObject { ["developerMessage"] = message, ["errors"] = new JArray(message) };

        private static string Unescape(string text) => Uri.UnescapeDataString(text.Replace('+', ' '));
    }
}
