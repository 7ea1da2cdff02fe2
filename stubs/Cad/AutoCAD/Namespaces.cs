// Stand-in for host namespaces that the road-check plug-in (005) imports but takes nothing from
// (AutoCAD's Internal, GraphicsInterface, LayerManager, Publishing, Customization, the database's
// Filters and Styles, AEC's ApplicationServices), and the plot engine type it names in an alias.
namespace Autodesk.AutoCAD.Internal { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.GraphicsInterface { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.LayerManager { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.Publishing { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.Customization { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.DatabaseServices.Filters { internal static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.DatabaseServices.Styles { internal static class NamespaceMarker { } }
namespace Autodesk.Aec.ApplicationServices { internal static class NamespaceMarker { } }

namespace Autodesk.AutoCAD.PlottingServices
{
    /// <summary>The engine that plots a layout; nothing is plotted here.</summary>
    public class PlotEngine { }
}
