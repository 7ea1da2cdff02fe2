// Stand-in for Autodesk.Aec.ProductInformation: the version of the host that runs the plug-ins.
namespace Autodesk.Aec
{
    public static class ProductInformation
    {
        /// <summary>The version this stand-in plays; a drawing may name another (productVersion), as a test does.</summary>
        public static double VersionIdAsDouble { get; internal set; } = 8.0;
    }
}
