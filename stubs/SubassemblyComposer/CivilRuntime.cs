// Stand-in for the Subassembly Composer runtime: only the names that 008's using lines need.
// The wrappers use none of them; the host program supplies ProxyDllTemplate.tpl instead.
namespace Autodesk.SubassemblyComposer.CivilRuntime
{
    internal static class NamespaceMarker { }
}

namespace Autodesk.SubassemblyComposer.CivilRuntime.Logging
{
    internal static class NamespaceMarker { }
}

namespace Autodesk.SubassemblyComposer.CivilRuntime.Primitive
{
    public struct Point2D { }
    public struct Point3D { }
    public struct Vector2D { }
    public struct Vector3D { }
    public struct Size2D { }
    public struct Rectangle2D { }
    public enum Orientation { }
}

namespace Autodesk.SubassemblyComposer.CivilRuntime.Enum
{
    public enum Lane { }
    public enum Side { }
}
