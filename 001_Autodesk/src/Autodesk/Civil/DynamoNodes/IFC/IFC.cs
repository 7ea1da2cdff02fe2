/*
 * Declares an empty public class with a parameterless constructor, hidden from the Dynamo library.
 */
using Autodesk.Civil.DatabaseServices;
using DynamoServices;
using Autodesk.DesignScript.Geometry;

namespace Autodesk.Civil.DynamoNodes.IFC
{
	[Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
	public class Ifc
	{
		public Ifc()
		{
		}
	}


}
