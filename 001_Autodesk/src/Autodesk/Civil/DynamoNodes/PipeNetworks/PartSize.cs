using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.DatabaseServices;
using DynamoServices;
using Autodesk.DesignScript.Runtime;
using Civil = Autodesk.Civil.ApplicationServices;

namespace Autodesk.Civil.DynamoNodes.PipeNetworks
{
    /// <summary>
    /// A PartSize, with which you can access information about the size of specific structures.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public class PartSize

    {
        private string _name;
        private Autodesk.Civil.DatabaseServices.Styles.PartSize _internal;
        private Autodesk.Civil.DatabaseServices.Styles.PartFamily _partFamily;
        private Autodesk.Civil.DynamoNodes.PipeNetworks.PartFamily _family;

        /// <summary>
        /// The name of the part size.
        /// </summary>
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// The PartFamily.
        /// </summary>
        public PartFamily PartFamily
        {
            get { return _family; }
        }

        internal Autodesk.Civil.DatabaseServices.Styles.PartSize Internal
        {
            get { return _internal; }
        }

        internal Autodesk.Civil.DatabaseServices.Styles.PartFamily AeccPartFamily
        {
            get { return _partFamily; }
        }

        /// <summary>
        /// Only this overload leaves _family unset, so PartFamily returns null for sizes built
        /// here. isDynamoOwned is accepted but not stored by either constructor.
        /// </summary>
        internal PartSize(Autodesk.Civil.DatabaseServices.Styles.PartSize partSize, Autodesk.Civil.DatabaseServices.Styles.PartFamily partFamily, bool isDynamoOwned)
        {
            _internal = partSize;
            // The name is copied once at construction, so Name does not follow later renames of
            // the catalogue size.
            _name = partSize.Name;
            _partFamily = partFamily;
        }

        /// <summary>
        /// Keeps the Dynamo family wrapper so PartFamily is not null, which SetSize needs when it
        /// reads partSize.PartFamily.Internal.
        /// </summary>
        internal PartSize(Autodesk.Civil.DatabaseServices.Styles.PartSize partSize, PipeNetworks.PartFamily partFamily, bool isDynamoOwned)
        {
            _internal = partSize;
            _name = partSize.Name;
            _partFamily = partFamily.Internal;
            _family = partFamily;
        }

        /// <summary>
        /// Export the PartSize as a string
        /// </summary>
        /// <returns>A string representation of the PartSize</returns>
        public override string ToString()
        {
            return $"PartSize(Name={Name})";
        }
    }

}
