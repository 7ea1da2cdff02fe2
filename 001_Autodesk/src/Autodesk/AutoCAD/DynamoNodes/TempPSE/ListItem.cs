using System;
// AutoCAD Internal (.NET) References
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;

// AutoCAD Civil (.NET) References
using Autodesk.Aec.DatabaseServices;

using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Runtime;

namespace Autodesk.AutoCAD.DynamoNodes.TempPSE
{
    /// <summary>
    /// An item of a list definition.
    /// </summary>
    public class ListItem
    {
        #region Internal Properties

        /// <summary>
        /// Wrapped database item; both properties read from it directly, so it must not be null.
        /// </summary>
        private Autodesk.Aec.DatabaseServices.ListItem Internal = null;

        #endregion

        #region Public Properties

        /// <summary>
        /// The Name of the list item.
        /// </summary>
        public String Name { get { return Internal.Name; } }

        /// <summary>
        /// Read live from the wrapped item, so it shows the description at call time.
        /// </summary>
        public String Description { get { return Internal.Description; } }

        #endregion

        internal ListItem(Autodesk.Aec.DatabaseServices.ListItem item)
        {
            Internal = item;
        }

        public override string ToString()
        {
            return string.Format("ListItem(Name={0}, Description={1})", Name, Description);
        }
    }
}
