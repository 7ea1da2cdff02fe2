/*
 * Wraps the Forge Data Management REST endpoints for one item in a project: looking it up by id,
 * and fetching its parent folder, its tip version and its version list. Public static entry points
 * delegate to private instance methods. Each builds a fresh RestClient on Service.BaseUrl and
 * sends a request with a Bearer token and the JSON:API content type. It then parses the response's
 * "data" node and copies selected attributes into new Folder, Version or Item objects that share
 * the caller's Project. The parent, tip and version calls read Item.Project.Id and Item.Id, so the
 * Item passed in needs both set, as ById does.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Autodesk.DesignScript.Runtime;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace Collaboration.Forge
{
    public class Item
    {
        /// <summary>
        /// Holds the raw "data" node converted to a dictionary by _JsonConverter, or null when that
        /// conversion failed.
        /// </summary>
        private Object m_json;
        private String m_type;
        private String m_id;
        private String m_access_token;
        private String m_displayname;
        private Hub m_hub;
        private Project m_project;

        public String Type { get => m_type; set => m_type = value; }

        public String Id { get => m_id; set => m_id = value; }

        /// <summary>
        /// JsonIgnore keeps the token out of JSON produced from this object.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        [JsonIgnore]
        public String Access_Token { get => m_access_token; set => m_access_token = value; }

        public String DisplayName { get => m_displayname; set => m_displayname = value; }

        [IsVisibleInDynamoLibrary(false)]
        public Hub Hub { get => m_hub; set => m_hub = value; }

        [IsVisibleInDynamoLibrary(false)]
        public Project Project { get => m_project; set => m_project = value; }

        public object Json { get => m_json; set => m_json = value; }

        /// <summary>
        /// Copies the token and hub from the project so every request this instance makes
        /// authenticates with the project's token; Id, DisplayName and Type stay unset until _byid
        /// fills them.
        /// </summary>
        internal Item(Project Project)
        {
            m_access_token = Project.Access_Token;
            m_hub = Project.Hub;
            m_project = Project;
        }

        /// <summary>
        /// The Item built here only supplies the project's token; _byid returns a separate,
        /// populated Item.
        /// </summary>
        public static Item ById(Project Project, String Id)
        {
            var func = new Item(Project);
            return func._byid(Project, Id);
        }

        /// <summary>
        /// The argument is also the instance whose token is used, so a null Item throws before any
        /// request is made.
        /// </summary>
        public static Folder GetParentFolder(Item Item)
        {
            return Item._getparentfolder(Item);
        }

        public static Version GetTip(Item Item)
        {
            return Item._gettip(Item);
        }

        public static List<Version> GetVersions(Item Item)
        {
            return Item._getversions(Item);
        }

        private Folder _getparentfolder(Item Item)
        {
            var client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            String uri = String.Format("data/v1/projects/{0}/items/{1}/parent", Item.Project.Id, Item.Id);
            var request = new RestRequest(uri);
            request.RequestFormat = RestSharp.DataFormat.Json;
            // Uses this instance's token; through the static wrappers this instance is the Item
            // argument itself.
            request.AddHeader("Authorization", String.Format("Bearer {0}", Access_Token));
            request.AddHeader("Content-Type", "application/vnd.api+json");

            var response = client.Execute(request);

            var content = response.Content;
            // The response status is not checked, so an empty or non-JSON body makes this parse
            // throw, and a body without a "data" node throws on the next line.
            dynamic json = JObject.Parse(content);
            String raw = (json["data"]).ToString();
            object dyn = null;
            // Failure here is swallowed on purpose so the typed fields are still filled; the
            // result's Json is then null.
            try { dyn = JsonConvert.DeserializeObject<IDictionary<string, Object>>(raw, new _JsonConverter()); } catch { }
            // Only name, displayName and id are copied into the Folder; everything else in the
            // node is reachable only through Json.
            var func = new Folder(Item.Project); { func.Name = ((String)(((json["data"])["attributes"])["name"])); func.DisplayName = ((String)(((json["data"])["attributes"])["displayName"])); func.Id = ((String)(((json["data"])["id"]))); func.Json = dyn; }
            return func;
        }

        private List<Version> _getversions(Item Item)
        {
            var exp = new List<Version>();

            var client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            String uri = String.Format("data/v1/projects/{0}/items/{1}/versions", Item.Project.Id, Item.Id);
            var request = new RestRequest(uri);
            request.RequestFormat = RestSharp.DataFormat.Json;
            request.AddHeader("Authorization", String.Format("Bearer {0}", Access_Token));
            request.AddHeader("Content-Type", "application/vnd.api+json");

            var response = client.Execute(request);

            var content = response.Content;
            dynamic json = JObject.Parse(content);
            // Each element of the "data" array becomes one Version, added in the order the
            // response lists them.
            foreach (dynamic d in json["data"])
            {
                String raw = d.ToString();
                object dyn = null;
                try { dyn = JsonConvert.DeserializeObject<IDictionary<string, Object>>(raw, new _JsonConverter()); } catch { }
                // A missing leaf key such as viewableGuid yields null for that property, but a
                // missing intermediate object such as attributes.extension.data throws for the
                // whole call.
                var func = new Version(Item.Project); { func.Id = ((String)(((d))["id"])); func.Name = ((String)(((d))["attributes"]["name"])); func.DisplayName = ((String)(((d))["attributes"]["displayName"])); func.SourceFileName = ((String)(((d))["attributes"]["extension"]["data"]["sourceFileName"])); func.VersionNumber = ((String)(((d))["attributes"]["versionNumber"])); func.ViewableGuid = ((String)(((d))["attributes"]["extension"]["data"]["viewableGuid"])); func.ViewableName = ((String)(((d))["attributes"]["extension"]["data"]["viewableName"])); func.Json = dyn; }
                exp.Add(func);
            }

            return exp;
        }

        private Version _gettip(Item Item)
        {
            var client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            String uri = String.Format("data/v1/projects/{0}/items/{1}/tip", Item.Project.Id, Item.Id);
            var request = new RestRequest(uri);
            request.RequestFormat = RestSharp.DataFormat.Json;
            request.AddHeader("Authorization", String.Format("Bearer {0}", Access_Token));
            request.AddHeader("Content-Type", "application/vnd.api+json");

            var response = client.Execute(request);

            var content = response.Content;
            dynamic json = JObject.Parse(content);
            String raw = (json["data"]).ToString();
            object dyn = null;
            try { dyn = JsonConvert.DeserializeObject<IDictionary<string, Object>>(raw, new _JsonConverter()); } catch { }
            // Same field mapping as in _getversions, applied to the single "data" object;
            // VersionNumber is kept as a string.
            var func = new Version(Item.Project); { func.Id = ((String)(((json["data"])["id"]))); func.Name = ((String)(((json["data"])["attributes"])["name"])); func.DisplayName = ((String)(((json["data"])["attributes"])["displayName"])); func.SourceFileName = ((String)(((json["data"])["attributes"])["extension"]["data"]["sourceFileName"])); func.VersionNumber = ((String)(((json["data"])["attributes"])["versionNumber"])); func.ViewableGuid = ((String)(((json["data"])["attributes"])["extension"]["data"]["viewableGuid"])); func.ViewableName = ((String)(((json["data"])["attributes"])["extension"]["data"]["viewableName"])); func.Json = dyn; }
            return func;
        }

        private Item _byid(Project Project, String Id)
        {
            var client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            String uri = String.Format("data/v1/projects/{0}/items/{1}", Project.Id, Id);
            var request = new RestRequest(uri);
            request.RequestFormat = RestSharp.DataFormat.Json;
            request.AddHeader("Authorization", String.Format("Bearer {0}", Access_Token));
            request.AddHeader("Content-Type", "application/vnd.api+json");

            var response = client.Execute(request);

            var content = response.Content;
            dynamic json = JObject.Parse(content);
            String raw = (json["data"]).ToString();
            object dyn = null;
            try { dyn = JsonConvert.DeserializeObject<IDictionary<string, Object>>(raw, new _JsonConverter()); } catch { }
            // Type comes from attributes.extension.type rather than the top-level type; Project,
            // Hub and token come from the Project argument via the constructor.
            var func = new Item(Project); { func.Id = ((String)(((json["data"])["id"]))); func.DisplayName = ((String)(((json["data"])["attributes"])["displayName"])); func.Type = ((String)(((json["data"])["attributes"])["extension"]["type"])); func.Json = dyn; }
            return func;
        }
    }
}
