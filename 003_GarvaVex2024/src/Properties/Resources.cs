using System.Drawing;

namespace GarvaVex2024.Properties
{
    /// <summary>The project's images, read from the pictures embedded in the assembly.</summary>
    internal static class Resources
    {
        internal static Bitmap OK => new Bitmap(typeof(Resources).Assembly.GetManifestResourceStream("GarvaVex2024.Resources.OK.png"));
    }
}
