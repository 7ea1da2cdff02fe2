/*
 * Wraps the folder endpoints of a REST data service. Each public static method reuses or
 * constructs a Folder, then calls a private instance method. That method builds a RestSharp GET
 * request against Service.BaseUrl with a bearer header taken from Access_Token, parses the body as
 * a JObject, and maps each entry under "data" to a Folder, Item or Version. Every Folder copies
 * its token, hub and project from a Project, so later calls made through it reuse that token. Each
 * raw entry is also converted to a dictionary with _JsonConverter and stored in Json.
 */
using System;
using System.Collections.Generic;
using RestSharp;
using Newtonsoft.Json.Linq;
using System.Net;
using Autodesk.DesignScript.Runtime;
using Newtonsoft.Json;

namespace Collaboration.Forge
{
    //https://developer.autodesk.com/en/docs/data/v2/reference/http/projects-project_id-folder-folder_id-GET/
    public class Folder
    {
        /// <summary>
        /// Dictionary form of this folder's raw JSON entry. It is null when the conversion threw,
        /// or when the folder was only constructed and never filled from a response.
        /// </summary>
        private dynamic m_json;
        private string m_name;
        private string m_id;
        /// <summary>
        /// Bearer token sent by every private request method; it is copied from the owning project
        /// at construction.
        /// </summary>
        private string m_access_token;
        private string m_displayname;
        private Hub m_hub;
        private Project m_project;

        public dynamic Json
        {
            get { return m_json; }
            set { m_json = value; }
        }
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }
        public string Id
        {
            get { return m_id; }
            set { m_id = value; }
        }

        /// <summary>
        /// JsonIgnore keeps the token out of Newtonsoft serialization of a Folder, and the Dynamo
        /// attribute hides it from the node library.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        [JsonIgnore]
        public string Access_Token
        {
            get { return m_access_token; }
            set { m_access_token = value; }
        }

        public string DisplayName
        {
            get { return m_displayname; }
            set { m_displayname = value; }
        }

        [IsVisibleInDynamoLibrary(false)]
        public Hub Hub
        {
            get { return m_hub; }
            set { m_hub = value; }
        }

        [IsVisibleInDynamoLibrary(false)]
        public Project Project
        {
            get { return m_project; }
            set { m_project = value; }
        }

        /// <summary>
        /// Copies only the token, hub and project. Name, Id, DisplayName and Json stay null until a
        /// caller assigns them, as the private methods do right after construction.
        /// </summary>
        internal Folder(Project Project)
        {
            m_access_token = Project.Access_Token;
            m_hub = Project.Hub;
            m_project = Project;
        }

        /// <summary>
        /// Runs the search as an instance call on the given folder, so that folder's own token
        /// authorizes the request. Filter is placed verbatim after "search?" in the resource path,
        /// so it must already be a complete query string.
        /// </summary>
        public static List<dynamic> Search(Folder Folder, string Filter)
        {

            return Folder._search(Folder, Filter);
        }

        /// <summary>
        /// Returns a mixed list of Folder and Item objects, so callers have to check each element's
        /// runtime type.
        /// </summary>
        public static List<dynamic> GetContentInFolder(Folder Folder)
        {
            return Folder._getcontent(Folder);
        }

        /// <summary>
        /// The same object is both receiver and argument here, so the project used in the URL and
        /// the one given to the result match.
        /// </summary>
        public static Folder GetParentFolder(Folder Folder)
        {
            return Folder._getparent(Folder);
        }

        /// <summary>
        /// The temporary Folder exists only to carry the project's token into _gettopfolders; the
        /// returned list holds new Folder instances.
        /// </summary>
        public static List<Folder> GetTopFolders(Project Project)
        {
            Folder folder = new Folder(Project);
            return folder._gettopfolders(Project);
        }

        /// <summary>
        /// The URL uses this instance's Project id and Folder's Id. The returned folder is built
        /// from the argument's Project, so it inherits that project's token and hub.
        /// </summary>
        private Folder _getparent(Folder Folder)
        {
            Folder _return_folder = null;

            RestClient _client = new RestClient();
            _client.BaseUrl = new Uri(Service.BaseUrl);
            string _url = string.Format("data/v1/projects/{0}/folders/{1}/parent", Project.Id,  Folder.Id);
            var _request = new RestRequest(_url, Method.GET);
            _request.RequestFormat = DataFormat.Json;
            _request.AddHeader("Authorization", string.Format("Bearer {0}", Access_Token));
            _request.AddHeader("Content-Type", "application/vnd.api+json");

            IRestResponse _response = _client.Execute(_request);
            string _result = _response.Content;
            // The body is parsed before the status is checked, so a non-JSON body makes
            // JObject.Parse throw whatever the status code.
            dynamic _json_response = JObject.Parse(_result);

            //get contents
            if (_response.StatusCode == HttpStatusCode.OK)
            {
                string _data_string = _json_response.data.ToString();
                dynamic _data = null;

                // A failed dictionary conversion is swallowed and leaves Json null. Name,
                // DisplayName and Id are still read from the dynamic JObject afterwards.
                try
                {
                    _data = JsonConvert.DeserializeObject<IDictionary<string, object>>(_data_string, new _JsonConverter());
                }
                catch { }


                _return_folder = new Folder(Folder.Project); ;
                _return_folder.Name = _json_response.data.attributes.name;
                _return_folder.DisplayName = _json_response.data.attributes.displayName;
                _return_folder.Id = _json_response.data.id;
                _return_folder.Json = _data;

            }
            else
            {
                // For a non-OK status, the whole body is converted to a dictionary, and the first
                // element of its "errors" array becomes the exception message. With a body whose
                // errors array has two entries, only the first is reported.
                dynamic _errors = JsonConvert.DeserializeObject<IDictionary<string, object>>(_json_response.ToString(), new _JsonConverter());
                throw new ArgumentException(_errors["errors"][0].ToString());
            }

            return _return_folder;
        }

            /// <summary>
            /// Top folders are addressed under the project/v1 path by hub id and project id. Every
            /// element of "data" becomes a Folder, with no check of its type.
            /// </summary>
            private List<Folder> _gettopfolders (Project Project)
        {
            List<Folder> _return_folders = new List<Folder>();

            RestClient _client = new RestClient();
            _client.BaseUrl = new Uri(Service.BaseUrl);
            string _url = string.Format("project/v1/hubs/{0}/projects/{1}/topFolders", Project.Hub.Id, Project.Id);
            var _request = new RestRequest(_url, Method.GET);
            _request.RequestFormat = DataFormat.Json;
            _request.AddHeader("Authorization", string.Format("Bearer {0}", Access_Token));
            _request.AddHeader("Content-Type", "application/vnd.api+json");

            IRestResponse _response = _client.Execute(_request);
            string _result = _response.Content;
            dynamic _json_response = JObject.Parse(_result);

            //get contents
            if (_response.StatusCode == HttpStatusCode.OK)
            {
                // An empty "data" array yields an empty list rather than an error.
                foreach (dynamic _item in _json_response.data)
                {
                    string _data_string = _item.ToString();
                    dynamic _data = null;

                    try
                    {
                        _data = JsonConvert.DeserializeObject<IDictionary<string, object>>(_data_string, new _JsonConverter());
                    }
                    catch { }





                    Folder _folder;


                    // Each folder is built from the Project argument, so it shares that project's
                    // token and hub.
                    Folder _return_folder = new Folder(Project);
                    _return_folder.Name = _item.attributes.name;
                    _return_folder.DisplayName = _item.attributes.displayName;
                    _return_folder.Id = _item.id;
                    _return_folder.Json = _data;
                    _folder = _return_folder;

                    _return_folders.Add(_folder);
                }

            }
            else
            {
                // Same error path as in _getparent: the first "errors" entry is thrown as an
                // ArgumentException.
                dynamic _errors = JsonConvert.DeserializeObject<IDictionary<string, object>>(_json_response.ToString(), new _JsonConverter());
                throw new ArgumentException(_errors["errors"][0].ToString());
            }
            return _return_folders;
        }
        /// <summary>
        /// Lists a folder's direct contents, using the argument's project id and folder id in the
        /// URL.
        /// </summary>
        private List<dynamic> _getcontent(Folder Folder)
        {
            List<dynamic> _return_items = new List<dynamic>();

            RestClient _client = new RestClient();
            _client.BaseUrl = new Uri(Service.BaseUrl);
            string _url = string.Format("data/v1/projects/{0}/folders/{1}/contents", Folder.Project.Id, Folder.Id);
            var _request = new RestRequest(_url, Method.GET);
            _request.RequestFormat = DataFormat.Json;
            _request.AddHeader("Authorization", string.Format("Bearer {0}", Access_Token));
            _request.AddHeader("Content-Type", "application/vnd.api+json");

            IRestResponse _response = _client.Execute(_request);
            string _result = _response.Content;
            dynamic _json_response = JObject.Parse(_result);

            //get contents
                foreach (dynamic _content in _json_response.data)
                {
                    string _data_string = _content.ToString();
                    dynamic _data = null;

                    try
                    {
                        _data = JsonConvert.DeserializeObject<IDictionary<string, object>>(_data_string, new _JsonConverter());
                    }
                    catch { }

                    // Entries of type "folders" become Folder. Every other type falls through to
                    // Item, including any type other than items.
                    if (_content.type == "folders")
                    {
                        Folder _folder;


                        Folder _return_folder = new Folder(Folder.Project);
                        _return_folder.Name = _content.attributes.name;
                        _return_folder.DisplayName = _content.attributes.displayName;
                        _return_folder.Id = _content.id;
                        _return_folder.Json = _data;
                        _folder = _return_folder;

                        _return_items.Add(_folder);
                    }
                    else
                    {
                        Item _item;
                       // An Item gets only Id, Json, DisplayName and Type. Type comes from
                       // attributes.extension.type, so a different entry shape fails at this
                       // dynamic member access.
                       Item _return_item = new Item(Folder.Project);
                        _return_item.Id = _content.id;
                        _return_item.Json = _data;
                        _return_item.DisplayName = _content.attributes.displayName;
                        _return_item.Type = _content.attributes.extension.type;
                        _item = _return_item;

                       _return_items.Add(_item);
                    }


                }

           
            return _return_items;
        }

        /// <summary>
        /// Keeps only entries whose type is "versions" and skips everything else. An empty result
        /// can therefore mean no matches, or matches of other types.
        /// </summary>
        private List<dynamic> _search(Folder Folder, string Filter)
        {
            List<dynamic> _return_items = new List<dynamic>();

            RestClient _client = new RestClient();
            _client.BaseUrl = new Uri(Service.BaseUrl);
            string _url = string.Format("data/v1/projects/{0}/folders/{1}/search?{2}", Folder.Project.Id, Folder.Id, Filter);
            var _request = new RestRequest(_url, Method.GET);
            _request.RequestFormat = DataFormat.Json;
            _request.AddHeader("Authorization", string.Format("Bearer {0}", Access_Token));
            _request.AddHeader("Content-Type", "application/vnd.api+json");

            IRestResponse _response = _client.Execute(_request);
            string _result = _response.Content;
            dynamic _json_response = JObject.Parse(_result);

            //get contents
            foreach (dynamic _content in _json_response.data)
            {
                string _data_string = _content.ToString();
                dynamic _data = null;

                try
                {
                    _data = JsonConvert.DeserializeObject<IDictionary<string, object>>(_data_string, new _JsonConverter());
                }
                catch { }

                if (_content.type == "versions")
                {
                    Version _version;


                    // Each version is tied to the searched folder's project, so it carries that
                    // project's token and hub.
                    Version _return_version = new Version(Folder.Project);
                    _return_version.Id = _content.id;
                    _return_version.Json = _data;
                    _return_version.Name = _content.attributes.name;
                    _return_version.DisplayName = _content.attributes.displayName;
                    // SourceFileName, ViewableGuid and ViewableName are read from the nested
                    // attributes.extension.data object. VersionNumber comes directly from
                    // attributes.
                    _return_version.SourceFileName = _content.attributes.extension.data.sourceFileName;
                    _return_version.VersionNumber = _content.attributes.versionNumber;
                    _return_version.ViewableGuid = _content.attributes.extension.data.viewableGuid;
                    _return_version.ViewableName = _content.attributes.extension.data.viewableName;
                    _version = _return_version;

                        _return_items.Add(_version);
                }


            }

        

            // The list holds Version objects only, typed as dynamic to match the other listing
            // methods.
            return _return_items;
        }
    }
    


}
