using System;
using System.Xml.Serialization;

namespace Collaboration.Navisworks.Xsd
{
    [System.Serializable]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")]
    [Autodesk.DesignScript.Runtime.SupressImportIntoVM]
    public enum toolType
    {
        none,
        wheel_view_object,
        wheel_tour_building,
        wheel_full_navigation,
        wheel_mini_view_object,
        wheel_mini_tour_building,
        wheel_mini_full_navigation,
        autocam_pan,
        autocam_zoom,
        autocam_zoom_window,
        autocam_orbit,
        autocam_orbit_free,
        autocam_orbit_constrained,
        autocam_look_at,
        autocam_look_around,
        autocam_walk,
        navigator_fixed,
        navigator_swivel,
        navigator_examine,
        navigator_walk,
        navigator_fly,
        navigator_turntable,
        navigator_zoom,
        navigator_pan_local,
        navigator_pan_world,
        navigator_swivel_world,
        navigator_orbit_world,
        navigator_zoom_box,
    }
}
