using System;

namespace Civil3DToolkit_UnitTests
{
    public partial class AutoCADToDynamoUnitTests
    {
        /// <summary>Whether two values agree within the toolkit's tolerance.</summary>
        private static bool IsClose(double a, double b) => Math.Abs(a - b) < Autodesk.Consulting.Utilities.TOLERANCE;
    }
}
