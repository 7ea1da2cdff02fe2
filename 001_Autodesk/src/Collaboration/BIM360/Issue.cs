/*
 * Reads and updates quality issues in one BIM 360 issue container through REST calls to
 * Service.BaseUrl, each sending the project's access token as a Bearer header. GetIssuesByFilter
 * builds a throwaway Issue from the Project only to reach _getissues. _getissues fetches one page
 * of issues, parses the JSON:API response and maps each entry onto a new Issue, adding a Pushpin
 * when a location is present. The two Set methods PATCH an existing issue using the container id,
 * id, title and token stored in it. On HTTP 200 they return that same object; failures are thrown
 * as exceptions.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Collaboration.Forge;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using Autodesk.DesignScript.Runtime;

namespace Collaboration.BIM360
{
	public class Issue
	{
		/// <summary>
		/// The Set methods read these copied fields rather than the Project. A new token assigned
		/// to the Project later does not reach an Issue built earlier.
		/// </summary>
		internal Issue(Project Project)
		{
			m_access_token = Project.Access_Token;
			m_hub = Project.Hub;
			m_project = Project;
			m_issuecontainerid = Project.IssueContainerId;
		}

		/// <summary>
		/// Holds either the attributes deserialized into a Dictionary or, when that fails, the
		/// whole issue entry as a JSON string, so callers cannot assume one runtime type.
		/// </summary>
		private object m_json;
		public object Json
		{
			get
			{
				return m_json;
			}
			set
			{
				m_json = value;
			}
		}

		private string m_title;
		public string Title
		{
			get
			{
				return m_title;
			}
			set
			{
				m_title = value;
			}
		}

		private string m_id;
		public string Id
		{
			get
			{
				return m_id;
			}
			set
			{
				m_id = value;
			}
		}

		private string m_access_token;
		/// <summary>
		/// Hidden from the Dynamo library and skipped by Newtonsoft serialization, so the token
		/// does not show up in node output or serialized JSON.
		/// </summary>
		[IsVisibleInDynamoLibraryAttribute(false)]
		[JsonIgnore]
		public string Access_Token
		{
			get
			{
				return m_access_token;
			}
			set
			{
				m_access_token = value;
			}
		}

		private string m_type;
		public string Type
		{
			get
			{
				return m_type;
			}
			set
			{
				m_type = value;
			}
		}

		private Hub m_hub;
		public Hub Hub
		{
			get
			{
				return m_hub;
			}
			set
			{
				m_hub = value;
			}
		}

		private Project m_project;
		public Project Project
		{
			get
			{
				return m_project;
			}
			set
			{
				m_project = value;
			}
		}

		private string m_status;
		public string Status
		{
			get
			{
				return m_status;
			}
			set
			{
				m_status = value;
			}
		}

		private string m_identifier;
		public string Identifier
		{
			get
			{
				return m_identifier;
			}
			set
			{
				m_identifier = value;
			}
		}

		private string m_targeturn;
		public string TargetURN
		{
			get
			{
				return m_targeturn;
			}
			set
			{
				m_targeturn = value;
			}
		}

		private string m_targeturnstartingversion;
		public string TargetURN_StartingVersion
		{
			get
			{
				return m_targeturnstartingversion;
			}
			set
			{
				m_targeturnstartingversion = value;
			}
		}

		private string m_issuecontainerid;
		public string ContainerId
		{
			get
			{
				return m_issuecontainerid;
			}
			set
			{
				m_issuecontainerid = value;
			}
		}

		/// <summary>
		/// Stays null unless the response had a pushpin_attributes object with at least one
		/// coordinate other than the string "NaN".
		/// </summary>
		private Pushpin m_pushpin;
		public Pushpin Pushpin
		{
			get
			{
				return m_pushpin;
			}
			set
			{
				m_pushpin = value;
			}
		}

		private string m_sheet_name;
		public string SheetName
		{
			get
			{
				return m_sheet_name;
			}
			set
			{
				m_sheet_name = value;
			}
		}

		/***************************************************/
		/**** Public Methods                            ****/
		/***************************************************/
		public static List<Issue> GetIssuesByFilter(Project Project, string Filter = "", int Limit = 100, int Offset = 0)
		{
			// The instance exists only to call the private method; the issues it returns get their
			// own Issue objects.
			var proj = new Issue(Project);
			return proj._getissues(Project, Limit, Offset, Filter);
		}

		/***************************************************/
		/**** Private Methods                           ****/
		/***************************************************/

		private List<Issue> _getissues(Project Project, int limit, int offset, string filter)
		{
			List<Issue> issues = new List<Issue>();

			var client = new RestClient();
			client.BaseUrl = new Uri(Service.BaseUrl);

			// Filter goes in verbatim right after "?", so it must already be an encoded query
			// fragment. Limit 100, offset 0 and filter "filter[status]=open" give
			// "quality-issues?filter[status]=open&page[limit]=100&page[offset]=0"; an empty filter
			// gives "?&page[limit]=...".
			var resource = string.Format("issues/v1/containers/{0}/quality-issues?{3}&page[limit]={1}&page[offset]={2}", Project.IssueContainerId, limit.ToString(), offset.ToString(), filter);

			

			var request = new RestRequest(resource, Method.GET);
			request.RequestFormat = DataFormat.Json;

			request.AddHeader("Authorization", string.Format("Bearer {0}", Project.Access_Token));
			request.AddHeader("Content-Type", "application/vnd.api+json");

			IRestResponse response = client.Execute(request);
			// Any status other than 200 is logged and thrown at once, with no retry.
			if (response.StatusCode != System.Net.HttpStatusCode.OK)
			{
				Log.Instance.Add(response.StatusCode.ToString());
				throw new Exception(string.Format("ERROR: {0}", response.StatusCode));
			}

			string rawresponse = "";
			// Re-reads Content every 500 ms until it is non-empty. The counter is checked before
			// it is incremented, so an empty body causes 12 sleeps, about 6 seconds, before the
			// loop gives up.
			int max_attempts = 10;
			int attempts = 0;
			while (true)
			{
				rawresponse = response.Content;
				if (rawresponse.Length > 0) { break; }
				System.Threading.Thread.Sleep(500);
				if (attempts > max_attempts) { break; }
				attempts++;
			}

			Log.Instance.Add(rawresponse);
			// An empty body yields null rather than an empty list, so callers must check for null.
			if (rawresponse.Length == 0)
			{ return null; }

			dynamic json_object = JObject.Parse(rawresponse);
			foreach (var jissue in json_object.data)
			{
				string attributes = jissue["attributes"].ToString();
				object json_attributes = null;

				try
				{
					// Attributes go through _JsonConverter into a string-keyed dictionary; any
					// exception falls through to the raw-string fallback below.
					json_attributes = JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(attributes, new List<JsonConverter>() { new _JsonConverter() }.ToArray());
				}
				catch
				{
					Log.Instance.Add(string.Format("Deserialization failed. Setting Json to original response. Attributes was {0}", attributes));
					json_attributes = jissue.ToString();
				}

				// Explicit string casts on absent JSON properties yield null, so a missing field
				// leaves the property null instead of throwing.
				var issue = new Issue(Project)
				{
					Id = (string)jissue["id"],
					Title = (string)jissue["attributes"]["title"],
					Json = json_attributes,
					Status = (string)jissue["attributes"]["status"],
					Type = (string)jissue["attributes"]["ng_issue_type_id"],
					Identifier = (string)jissue["attributes"]["identifier"],
					TargetURN = (string)jissue["attributes"]["target_urn"],
					TargetURN_StartingVersion = (string)jissue["attributes"]["starting_version"]
				};

				// SheetName stays null for issues without sheet_metadata.
				if (jissue["attributes"]["sheet_metadata"] != null)
				{
					issue.SheetName = (string)jissue["attributes"]["sheet_metadata"]["sheetName"];
				}

				// Only the literal string "NaN" counts as no location here. Parsing with
				// InvariantCulture reads "1.5" the same on any machine locale, and a single "NaN"
				// coordinate parses to double.NaN.
				if (jissue["attributes"]["pushpin_attributes"] is JObject &&
					((string)jissue["attributes"]["pushpin_attributes"]["location"]["x"] != "NaN" ||
					(string)jissue["attributes"]["pushpin_attributes"]["location"]["y"] != "NaN" ||
					(string)jissue["attributes"]["pushpin_attributes"]["location"]["z"] != "NaN"))
				{
					double x = double.Parse((string)jissue["attributes"]["pushpin_attributes"]["location"]["x"], CultureInfo.InvariantCulture);
					double y = double.Parse((string)jissue["attributes"]["pushpin_attributes"]["location"]["y"], CultureInfo.InvariantCulture);
					double z = double.Parse((string)jissue["attributes"]["pushpin_attributes"]["location"]["z"], CultureInfo.InvariantCulture);

					// The Pushpin is handed the issue it belongs to, then attached back to it.
					var pp = new Pushpin(issue)
					{
						Location = Point.ByCoordinates(x, y, z),

						ExternalId = (string)jissue["attributes"]["pushpin_attributes"]["external_id"],
						ObjectId = (string)jissue["attributes"]["pushpin_attributes"]["object_id"],
						Type = (string)jissue["attributes"]["pushpin_attributes"]["type"]
					};
					issue.Pushpin = pp;

				}
				issues.Add(issue);
			}

			return issues;
		}

		public static Issue SetAttrituteByNameAndValue(Issue issue, string attribute, string value)
		{
			List<Issue> issues = new List<Issue>();

			var client = new RestClient();
			client.BaseUrl = new Uri(Service.BaseUrl);

			string resource = string.Format("issues/v1/containers/{0}/quality-issues/{1}", issue.ContainerId, issue.Id);

			var request = new RestRequest(resource, Method.PATCH);
			request.RequestFormat = DataFormat.Json;

			request.AddHeader("Authorization", string.Format("Bearer {0}", issue.Access_Token));
			request.AddHeader("Content-Type", "application/vnd.api+json");

			Dictionary<string, dynamic> attributes = new Dictionary<string, dynamic>();
			// The title is always sent. If attribute is "status" and value is "open", the body
			// attributes are {title: current Title, status: "open"}. If attribute is "title", only
			// the new value is sent.
			if (attribute != "title")
			{
				attributes.Add("title", issue.Title);
			}
			attributes.Add(attribute, value);

			// Produces the JSON:API body
			// {"data":{"id":...,"type":"quality_issues","attributes":{...}}}.
			var data = new { data = new { id = issue.Id, type = "quality_issues", attributes = attributes } };
			var changes = JsonConvert.SerializeObject(data);

			request.AddParameter("application/vnd.api+json", changes, ParameterType.RequestBody);

			IRestResponse response = client.Execute(request);

			// Returns the same instance unchanged; Title, Status and other local fields still hold
			// their old values after a successful PATCH.
			if (response.StatusCode == System.Net.HttpStatusCode.OK)
			{
				return issue;
			}
			else
			{
				// The error body is run through _JsonConverter, and the first entry of its
				// "errors" array becomes the exception message.
				dynamic errors = JObject.Parse(response.Content);
				var y = JsonConvert.DeserializeObject<IDictionary<string, dynamic>>(errors.ToString(), new List<JsonConverter>() { new _JsonConverter() }.ToArray());
				throw new ArgumentException(y["errors"][0].ToString());
			}
		}
		public static Issue SetAttritutesByNameAndValue(Issue issue, DesignScript.Builtin.Dictionary attributes)
		{
			List<Issue> issues = new List<Issue>();

			var client = new RestClient();
			client.BaseUrl = new Uri(Service.BaseUrl);

			string resource = string.Format("issues/v1/containers/{0}/quality-issues/{1}", issue.ContainerId, issue.Id);

			var request = new RestRequest(resource, Method.PATCH);
			request.RequestFormat = DataFormat.Json;

			request.AddHeader("Authorization", string.Format("Bearer {0}", issue.Access_Token));
			request.AddHeader("Content-Type", "application/vnd.api+json");

			Dictionary<string, dynamic> attrs = new Dictionary<string, dynamic>();
			// Copies the Dynamo dictionary into a string-keyed dictionary that Newtonsoft can
			// serialize as the attributes object.
			foreach (var key in attributes.Keys)
			{
				attrs.Add(key, attributes.ValueAtKey(key));
			}

			// The current title is added only when the caller did not supply one, so a
			// caller-supplied title wins.
			if (!attrs.ContainsKey("title"))
			{
				attrs.Add("title", issue.Title);
			}

			var data = new { data = new { id = issue.Id, type = "quality_issues", attributes = attrs } };
			var changes = JsonConvert.SerializeObject(data);

			request.AddParameter("application/vnd.api+json", changes, ParameterType.RequestBody);

			IRestResponse response = client.Execute(request);

			if (response.StatusCode == System.Net.HttpStatusCode.OK)
			{
				return issue;
			}
			else
			{
				// Unlike the single-attribute version, this one reports only the status code, not
				// the server's error details.
				throw new ArgumentException(response.StatusCode.ToString());


			}
		}
	}

}
