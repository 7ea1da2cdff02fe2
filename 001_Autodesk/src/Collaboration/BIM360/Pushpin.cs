/*
 * Holds one issue pushpin: an external id, an object id, a type string, a Dynamo Point location
 * and the Issue it belongs to. The properties simply read and write their backing fields.
 */
#region Namespaces

using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;

#endregion
namespace Collaboration.BIM360
{
    public class Pushpin
    {
        private object m_externalid;

        public object ExternalId
        {
            get { return m_externalid; }
            set { m_externalid = value; }
        }

        private string m_objectid;

        public string ObjectId
        {
            get { return m_objectid; }
            set { m_objectid = value; }
        }

        private string m_type;

        public string Type
        {
            get { return m_type; }
            set { m_type = value; }
        }

        private Issue m_issue;

        public Issue Issue
        {
            get { return m_issue; }
            set { m_issue = value; }
        }

        private Point m_location;

        public Point Location
        {
            get { return m_location; }
            set { m_location = value; }
        }

        /// <summary>
        /// Only code in the same assembly can create one, and it sets just the issue; the other
        /// fields stay null until assigned.
        /// </summary>
        internal Pushpin(Issue Issue)
        {
            m_issue = Issue;
        }
    }
}
