/*
 * Fetches the hubs that an access token can see from the project/v1/hubs endpoint at
 * Service.BaseUrl and wraps each returned entry in a Hub. GetAllHubs and GetHubsByFilter both send
 * a GET request with a Bearer header and parse the response body as JSON. On status 200 they build
 * one Hub per element of the data array, copying its id, name and extension type and keeping the
 * token on each Hub for later calls. Any other status raises an ArgumentException carrying the
 * response's developerMessage.
 */
using System;
using System.Collections.Generic;
using Autodesk.DesignScript.Runtime;
using RestSharp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
namespace Collaboration.Forge
{
    public class Hub
    {
        /// <summary>
        /// The constructors are private, so outside code gets Hub instances only from the static
        /// query methods below.
        /// </summary>
        private Hub(string Token)
        {
            this.m_access_token = Token;
        }
        private Hub(string Token, string id)
        {
            this.m_access_token = Token;
            this.m_id = id;
        }
        /// <summary>
        /// Holds the entry as a dictionary produced by _JsonConverter, or null when that conversion
        /// threw.
        /// </summary>
        private object m_json;
        private string m_name;
        private string m_type;
        private string m_id;
        private string m_access_token;
        public object Json
        {
            get { return m_json; }
            set { m_json = value; }
        }
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }
        public string Type
        {
            get { return m_type; }
            set { m_type = value; }
        }
        public string Id
        {
            get { return m_id; }
            set { m_id = value; }
        }
        /// <summary>
        /// The token is kept out of the Dynamo node library and out of Json.NET serialization of a
        /// Hub.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        [JsonIgnore]
        public string Access_Token
        {
            get { return m_access_token; }
            set { m_access_token = value; }
        }
        #region Helpers 
        private List<Hub> _GetHubsFilter(string filter)
        {
            List<Hub> hubs = new List<Hub>();
            var client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            // The filter is inserted verbatim after "?", so it must already be a formed, encoded
            // query string; a null or empty filter gives "project/v1/hubs?".
            var request = new RestRequest(string.Format("project/v1/hubs?{0}", filter), Method.GET)
            { RequestFormat = DataFormat.Json };
            request.AddHeader("Authorization", string.Format("Bearer {0}", this.Access_Token));
            var response = client.Execute(request);
            var content = response.Content;
            // The body is parsed before the status is checked, so a body that is not a JSON object
            // makes JObject.Parse throw before the ArgumentException path is reached.
            dynamic container = JObject.Parse(content);
            if (response.StatusCode == System.Net.HttpStatusCode.OK)
            {
                foreach (var data in container.data)
                {
                    string dataString = data.ToString();
                    dynamic data_json_ = null;
                    // A conversion failure is swallowed, and the Hub is still added with Json left
                    // null.
                    try
                    {
                        data_json_ = JsonConvert.DeserializeObject<System.Collections.Generic.IDictionary<string, object>>(dataString, new JsonConverter[]
                            {
                                        new _JsonConverter()
                            });
                    }
                    catch
                    {
                    }
                    // Each entry must carry attributes.extension.type and attributes.name; every
                    // new Hub reuses this instance's token.
                    hubs.Add(new Hub(this.Access_Token) { Id = (string)data.id, Json = data_json_, Type = (string)data.attributes.extension.type, Name = (string)data.attributes.name });
                }
                return hubs;
            }
            else
            {
                // If the error body has no developerMessage, the exception message is null.
                throw new System.ArgumentException((string)container["developerMessage"]);// Wrong credentials or service unavailable
            }
        }
        #endregion
        public static List<Hub> GetHubsByFilter(string AccesToken, string Filter)
        {
            // This Hub exists only to carry the token into _GetHubsFilter.
            Hub fl = new Hub(AccesToken);
            return fl._GetHubsFilter(Filter);
        }
        public static List<Hub> GetAllHubs(string AccessToken)
        {
            // Repeats the helper's request and mapping, with no query string appended.
            List<Hub> hubs = new List<Hub>();
            var client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            string resource = "project/v1/hubs";
            var request = new RestRequest(resource, Method.GET)
            { RequestFormat = DataFormat.Json };
            request.AddHeader("Authorization", string.Format("Bearer {0}", AccessToken));
            var response = client.Execute(request);
            var content = response.Content;
            dynamic container = JObject.Parse(content);
            if (response.StatusCode == System.Net.HttpStatusCode.OK)
            {
                foreach (var data in container.data)
                {
                    string dataString = data.ToString();
                    dynamic data_json_ = null;
                    try
                    {
                        data_json_ = JsonConvert.DeserializeObject<System.Collections.Generic.IDictionary<string, object>>(dataString, new JsonConverter[]
                            {
                                        new _JsonConverter()
                            });
                    }
                    catch
                    {
                    }
                    hubs.Add(new Hub(AccessToken) { Id = (string)data.id, Json = data_json_, Type = (string)data.attributes.extension.type, Name = (string)data.attributes.name });
                }
                return hubs;
            }
            else
            {
                throw new System.ArgumentException((string)container["developerMessage"]);// Wrong credentials or service unavailable
            }
        }

    }

}
