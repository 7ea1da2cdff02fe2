namespace Autodesk.Civil.DynamoNodes.GIS
{
    /// <summary>
    /// Mg data types.
    /// </summary>
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibraryAttribute(false)]
    public enum MgDataType
    {
        //
        // Summary:
        //     Indicates a MgBlobProperty.
        Blob = 10,
        //
        // Summary:
        //     Boolean value.
        Boolean = 1,
        //
        // Summary:
        //     8 bit integer. 
        Byte = 2,
        //
        // Summary:
        //     Concatenated series of bytes understand as string.
        CLOB = 11,
        //
        // Summary:
        //     Date and time data.
        DateTime = 3,
        //
        // Summary:
        //     High precision number.
        Decimal = 15,
        //
        // Summary:
        //     64 bit number.
        Double = 5,
        //
        // Summary:
        //     A MgFeatureProperty.
        Feature = 12,
        //
        // Summary:
        //     A MgGeometricProperty.
        Geometry = 13,
        //
        // Summary:
        //     16 bit integer.
        Int16 = 6,
        //
        // Summary:
        //     32 bit integer.
        Int32 = 7,
        //
        // Summary:
        //     64 bit integer.
        Int64 = 8,
        //
        // Summary:
        //     Indicates a property with a Null value.
        Null = 0,
        //
        // Summary:
        //     A MgRasterProperty.
        Raster = 14,
        //
        // Summary:
        //     32 bit number.
        Single = 4,
        //
        // Summary:
        //     Variable-length string of characters.
        String = 9,
    }
}
