// Stand-in for host namespaces that the 2024 road-check plug-in (003) imports but takes nothing from
// (AutoCAD's COM interop, customization, graphics and palette namespaces; AEC's and Map's; Civil's
// Geometry and Runtime), and the host type it names in an alias.
namespace Autodesk.AutoCAD.Interop { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.Interop.Common { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.Customization.Internal { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.GraphicsSystem { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.BoundaryRepresentation { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.Windows.ToolPalette { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.Windows.Data { internal static class NamespaceMarker { } }
namespace Autodesk.Aec.Geometry { internal static class NamespaceMarker { } }
namespace Autodesk.Aec.Land { internal static class NamespaceMarker { } }
namespace Autodesk.Aec.Publishing.AutoCAD { internal static class NamespaceMarker { } }
namespace Autodesk.Aec.Publishing.AJT { internal static class NamespaceMarker { } }
namespace Autodesk.Aec.Publishing.Jobs { internal static class NamespaceMarker { } }
namespace Autodesk.Gis.Map { internal static class NamespaceMarker { } }
namespace Autodesk.Civil.Geometry { internal static class NamespaceMarker { } }
namespace Autodesk.Civil.Runtime { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.GraphicsInterface
{
    /// <summary>A view of the graphics system; nothing is displayed here.</summary>
    public class View { }
}
