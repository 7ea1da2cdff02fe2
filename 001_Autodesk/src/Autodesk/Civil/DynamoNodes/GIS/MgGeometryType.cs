namespace Autodesk.Civil.DynamoNodes.GIS
{
    /// <summary>
    /// Mg geometry types.
    /// </summary>
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(false)]
    public enum MgGeometryType
    {
        // Summary:
        //     Any geometry type..
        All = 0,
        //
        // Summary:
        //     Any point type..
        Point = 1,
        //
        // Summary:
        //     Geometries of type MgLineString.
        Line = 2,
        //
        // Summary:
        //     Geometries of type MgPolygon. A shape.
        Polygon = 3,
        /// <summary>
        /// Text.
        /// </summary>
        Text = 4,
    }
}
