/*
 * Obtains and holds an access token for the REST service at Service.BaseUrl. ByClientIdAndSecret
 * sends the client-credentials request while constructing the Token. It stores the parsed reply as
 * a string dictionary in Json and copies its access_token into the private field that both
 * AccesToken and _Access_Token read. The public dictionary constructor instead rebuilds a Token
 * from a reply that was already parsed, and that reply must contain access_token.
 */
using System;
using System.Collections.Generic;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace Collaboration.Forge
{
    public class Token
    {

        private Dictionary<String, string> m_json;
        public Dictionary<string, string> Json { get => m_json; set => m_json = value; }
        [JsonIgnore]
        private string _ClientId { get => m_clientid; set => m_clientid = value; }
        private string m_clientid;
        [JsonIgnore]
        private string _ClientSecret { get => m_clientsecret; set => m_clientsecret = value; }
        private string m_clientsecret;
        [JsonIgnore]
        public string AccesToken { get => m_access_token;}
        private string m_access_token;

        [IsVisibleInDynamoLibrary(false)]
        [JsonIgnore]
        public string _Access_Token { get => m_access_token; set => m_access_token = value; }


        private Token(string ClientId, string ClientSecret, string Scope)
        {
            m_clientid = ClientId;
            m_clientsecret = ClientSecret;
            m_json = GetToken(ClientId, ClientSecret, "client_credentials", Scope);
            // When the reply has no access_token, its developerMessage is stored in the token
            // field, so AccesToken then holds the service's error text instead of a token.
            if(m_json.ContainsKey("access_token"))
            {
                m_access_token = Json["access_token"];
            }
            else
            {
                m_access_token = Json["developerMessage"];
            }

        }

        [IsVisibleInDynamoLibrary(false)]
        public Token(Dictionary<string, string> json)
        {
            m_access_token = json["access_token"];
            Json = json;
        }

        public static Token ByClientIdAndSecret(string ClientId, string ClientSecret, string Scope = "data:read")
        {
            return new Token(ClientId, ClientSecret, Scope);
        }

        /// <summary>
        /// Sends client_id, grant_type, client_secret and scope as form parameters in a POST to
        /// authentication/v1/authenticate. It logs the second segment of the response URI and
        /// returns the JSON body read as string keys and string values.
        /// </summary>
        private Dictionary<string, string> GetToken(string ClientId, string ClientSecret, string GrantType, string Scope)
        {
            RestClient client = new RestClient();
            client.BaseUrl = new Uri(Service.BaseUrl);
            string resource = $"authentication/v1/authenticate";
            RestRequest request = new RestRequest(resource, Method.POST);

            request.AddParameter("client_id", ClientId, ParameterType.GetOrPost);
            request.AddParameter("grant_type", GrantType, ParameterType.GetOrPost);
            request.AddParameter("client_secret", ClientSecret, ParameterType.GetOrPost);
            request.AddParameter("scope", Scope, ParameterType.GetOrPost);

            IRestResponse response = client.Execute(request);
            Log.Instance.Add(response.ResponseUri.Segments[1]);
            var jJObject = JObject.Parse(response.Content);


            Dictionary<string,string> json = JsonConvert.DeserializeObject<Dictionary<string, string>>(jJObject.ToString());

            return json;
        }
    }


}
