/*
 * Holds the metadata for one version of a project item. It keeps the project, hub and access token
 * it was created from, plus a raw JSON payload. GetItemId reads the parent item's id out of that
 * payload at runtime. Every other member is a plain get/set over a private field.
 */
using Autodesk.DesignScript.Runtime;
using Newtonsoft.Json;
using RestSharp;
using System;

namespace Collaboration.Forge
{
    public class Version
    {
        /// <summary>
        /// The payload is read through dynamic string indexers in _getitemid, so the assigned
        /// object must support indexing by key.
        /// </summary>
        private object m_json;
        public object Json
        {
            get { return m_json; }
            set { m_json = value;  }
        }

        private string m_name;
        public string Name {
            get { return m_name; }
            set { m_name = value; }
        }

        private string m_id;
        public string Id {
            get { return m_id; }
            set { m_id = value; }
        }

        private string m_access_token;
        /// <summary>
        /// JsonIgnore keeps the token out of serialized output, and the attribute hides it from the
        /// Dynamo library.
        /// </summary>
        [IsVisibleInDynamoLibrary(false), JsonIgnore]
        public string Access_Token {
            get { return m_access_token; }
            set { m_access_token = value; }
        }

        private string m_displayname;
        public string DisplayName {
            get { return m_displayname; }
            set { m_displayname = value; }
        }

        private Hub m_hub;
        [IsVisibleInDynamoLibrary(false)]
        public Hub Hub {
            get { return m_hub; }
            set { m_hub = value; }
        }

        private Project m_project;
        [IsVisibleInDynamoLibrary(false)]
        public Project Project {
            get { return m_project; }
            set { m_project = value; }
        }

        private string m_versionnumber;
        public string VersionNumber {
            get { return m_versionnumber; }
            set { m_versionnumber = value; }
        }

        private string m_sourcefilename;
        public string SourceFileName {
            get { return m_sourcefilename; }
            set { m_sourcefilename = value; }
        }

        private string m_viewablename;
        public string ViewableName {
            get { return m_viewablename; }
            set { m_viewablename = value; }
        }

        private string m_viewableguid;
        public string ViewableGuid {
            get { return m_viewableguid; }
            set { m_viewableguid = value; }
        }

        /// <summary>
        /// Project must not be null. The token and hub are read once here, so replacing them on the
        /// project later does not update this version.
        /// </summary>
        internal Version(Project Project)
        {
            m_access_token = Project.Access_Token;
            m_project = Project;
            m_hub = Project.Hub;
        }

        /// <summary>
        /// A null Version throws when _getitemid is called on it.
        /// </summary>
        public static string GetItemId(Version Version)
        {
            return Version._getitemid(Version);
        }

        private string _getitemid(Version Version)
        {
            // The indexers bind at runtime and follow relationships, then item, data and id. The
            // final value is assigned to a string.
            dynamic o = Version.Json;
            string item = o["relationships"]["item"]["data"]["id"];
            return item;
        }


    }
}
