using Autodesk.DesignScript.Runtime;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace Collaboration.Forge
{
    /// <summary>
    /// A project of a hub, built from the hub's projects endpoint; it holds the hub and its token
    /// so later requests on this project can authenticate.
    /// </summary>
    public class Project
    {
        /// <summary>
        /// This class contains the attributes of a Project.
        /// The class contains attributes related to the Forge communication 
        /// and a JSON object for specific attribute that may change over time.
        /// </summary>

       private object m_json;
        /// <summary>
        /// Returns the JSON object.
        /// </summary>
        /// <returns name="Object">The JSON object.</returns>
        /// <search>project, json</search>
        public object Json
        {
            get { return m_json; }
            set { m_json = value; }
        }

       private string m_name;
        /// <summary>
        /// Returns the name of the project.
        /// </summary>
        /// <returns name="String">The name of the project.</returns>
        /// <search>project, name</search>
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

       private string m_id;
        /// <summary>
        /// Returns the ID of the project.
        /// </summary>
        /// <returns name="String">The ID of the project.</returns>
        /// <search>project, id</search>
        public string Id
        {
            get { return m_id; }
            set { m_id = value; }
        }

       /// <summary>
       /// Excluded from JSON serialization and hidden in Dynamo so the bearer token is not written
       /// out with the project data.
       /// </summary>
       private string m_access_token;
        /// <summary>
        /// Returns the access-token of the project.
        /// </summary>
        /// <returns name="String">The access-token of the project.</returns>
        /// <search>id, access token </search>
        [IsVisibleInDynamoLibrary(false)]
        [JsonIgnore]
        public string Access_Token
        {
            get { return m_access_token; }
            set { m_access_token = value; }
        }

       private string m_issuecontainerid;
        /// <summary>
        /// Returns the container id of the issues.
        /// </summary>
        /// <returns name="String">The container id of the issues.</returns>
        /// <search>issue, container, id </search>
        public string IssueContainerId
        {
            get { return m_issuecontainerid; }
            set { m_issuecontainerid = value; }
        }

       private Hub m_hub;
        /// <summary>
        /// Returns the hub of the project.
        /// </summary>
        /// <returns name="Hub">The hub of the project.</returns>
        /// <search>project, hub</search>
        [IsVisibleInDynamoLibrary(false)]
        public Hub Hub
        {
            get { return m_hub; }
            set { m_hub = value; }
        }        

        // internal default constructor
        internal Project(Hub Hub)
        {
            // The token is copied from the hub at construction, so later changes to the hub token
            // do not reach this project.
            m_access_token = Hub.Access_Token;
            m_hub = Hub;
        }

        // internal with Id
        internal Project(Hub Hub, string Id)
        {
            m_access_token = Hub.Access_Token;
            m_hub = Hub;
            m_id = Id;
        }

        /// <summary>
        /// This function returns all projects of a hub.
        /// </summary>
        /// <param name="Hub">The Hub to query</param>
        /// <returns name="Project">The project list</returns>
        /// <search>project, list</search>
        public static List<Project> GetAllProjects(Hub Hub)
        {
            return _getprojects(Hub);
        }

        /// <summary>
        /// This function returns a project based on a filter statement.
        /// </summary>
        /// <param name="Hub">The Hub to query</param>
        /// <param name="Filter">The filter statement, for example, the id is 1234 : "filter[id]=1234".
        /// To use the ProjectSelector, copy the expression e.g. "filter[id]=b.75c4f490-ceaa-490e-b4ac-ccd72606bfd5"
        /// paste it in the slot above and manually disconnect the ProjectSelector from the slot of the expression.</param>
        /// <returns name="Project">The project</returns>
        /// <search>project, list</search>
        public static List<Project> GetProjectsByFilter(Hub Hub, string Filter = "")
        {
            return _getprojectfilter(Hub, Filter);
        }

        /// <summary>
        /// Returns one Project per item of the response "data" array, in response order; an empty
        /// array yields an empty list.
        /// </summary>
        private static List<Project> _getprojects(Hub Hub)
        {
            // connect to API to retrieve details
            List<Project> projectlist = new List<Project>();
            var client = new RestClient(Service.BaseUrl);

            var request = new RestRequest(string.Format("project/v1/hubs/{0}/projects", Hub.Id), Method.GET);
            request.RequestFormat = DataFormat.Json;
            request.AddHeader("Authorization", string.Format("Bearer {0}", Hub.Access_Token));
            
            // execute the request
            IRestResponse response = client.Execute(request);
            var content = response.Content; // raw content as string
            // The body is parsed before the status check, so a non-JSON body (for example an empty
            // response on a network failure) throws here from JObject.Parse instead of reaching
            // the error branch below.
            dynamic jsonResponse = JObject.Parse(content);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                foreach (dynamic project in jsonResponse.data)
                {
                    string projectjson = project.ToString();
                    object projectjsonasdict = null;
                    try
                    {
                        // The raw project JSON is kept as a dictionary for attributes not mapped
                        // to properties; if conversion fails, Json is left null and the project is
                        // still returned.
                        projectjsonasdict = JsonConvert.DeserializeObject<IDictionary<string, object>>(projectjson, new _JsonConverter());
                    }
                    catch { };
                    string issuecontainerid = null;
                    // Only hubs of exactly this type get an issue container id; for any other hub
                    // type IssueContainerId stays null. For this type a project lacking
                    // relationships.issues.data throws at runtime through the dynamic access.
                    if (Hub.Type == @"hubs:autodesk.bim360:Account")
                        issuecontainerid = (string)project.relationships.issues.data.id;

                    // The hub constructor sets the token and hub; the rest comes from the response
                    // item.
                    Project projectObj = new Project(Hub)
                    {
                        Id = (string)project.id,
                        Json = projectjsonasdict,
                        Name = (string)project.attributes.name,
                        IssueContainerId = issuecontainerid
                    };
                    projectlist.Add(projectObj);
                }
                return projectlist;
            }
            else
            {
                dynamic errorjson = JsonConvert.DeserializeObject<IDictionary<string, object>>(jsonResponse.ToString(), new _JsonConverter());
                // The error body must hold a "developerMessage" key; the call surfaces it as an
                // ArgumentException so the node shows the service message.
                throw new ArgumentException(errorjson["developerMessage"]);
            }
        }

        /// <summary>
        /// Same mapping as the unfiltered query, with the filter expression passed through as the
        /// query string.
        /// </summary>
        private static List<Project> _getprojectfilter(Hub Hub, string filter)
        {
            // connect to API to retrieve details
            List<Project> projectlist = new List<Project>();
            var client = new RestClient(Service.BaseUrl);

            // The filter is appended verbatim as the query string, e.g. "filter[id]=1234" gives
            // "project/v1/hubs/{hub}/projects?filter[id]=1234". With the default empty filter the
            // path ends in "?" and all projects are listed.
            var request = new RestRequest(string.Format("project/v1/hubs/{0}/projects?{1}", Hub.Id, filter), Method.GET);
            request.RequestFormat = DataFormat.Json;
            request.AddHeader("Authorization", string.Format("Bearer {0}", Hub.Access_Token));
            request.AddHeader("Content-Type", "application/vnd.api+json");
            
            // execute the request
            IRestResponse response = client.Execute(request);
            var content = response.Content; // raw content as string
            // As in the unfiltered query, parsing happens before the status check, so a non-JSON
            // body throws here rather than as an ArgumentException.
            dynamic jsonResponse = JObject.Parse(content);

            if (response.StatusCode == HttpStatusCode.OK)
            {
                foreach (dynamic project in jsonResponse.data)
                {
                    string projectjson = project.ToString();
                    object projectjsonasdict = null;
                    try
                    {
                        // A failed conversion leaves Json null but keeps the project in the
                        // result.
                        projectjsonasdict = JsonConvert.DeserializeObject<IDictionary<string, object>>(projectjson, new _JsonConverter());
                    }
                    catch { };
                    string issuecontainerid = null;
                    // Same rule as the unfiltered query: only this exact hub type yields an issue
                    // container id, and for it a missing issues relationship throws.
                    if (Hub.Type == @"hubs:autodesk.bim360:Account")
                        issuecontainerid = (string)project.relationships.issues.data.id;

                    Project projectObj = new Project(Hub)
                    {
                        Id = (string)project.id,
                        Json = projectjsonasdict,
                        Name = (string)project.attributes.name,
                        IssueContainerId = issuecontainerid
                    };
                    projectlist.Add(projectObj);
                }
                return projectlist;
            }
            else
            {
                dynamic errorjson = JsonConvert.DeserializeObject<IDictionary<string, object>>(jsonResponse.ToString(), new _JsonConverter());
                // Requires "developerMessage" in the error body, otherwise the lookup fails
                // instead of this exception.
                throw new ArgumentException(errorjson["developerMessage"]);
            }
        }
    }
}
