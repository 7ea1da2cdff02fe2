// Stand-in for what Dynamo's superelevation nodes read of Autodesk.Civil.DatabaseServices beyond
// the road checks: a critical station's type (the same as its station type), attainment region and
// roll, and the station of a superelevation curve's point of intersection, as the drawing gives them.
namespace Autodesk.Civil.DatabaseServices
{
    public enum SuperelevationAttainmentRegionType { None, InAlignment, OutOfAlignment, Shared }

    /// <summary>Which way the section rolls at a critical station.</summary>
    public enum SuperelevationRollType { None, RollToLeft, RollToRight }

    public partial class SuperelevationCriticalStation
    {
        public SuperelevationCriticalStationType Type { get => StationType; set => StationType = value; }
        public SuperelevationAttainmentRegionType Region { get; set; }
        public SuperelevationRollType SuperelevationRoll { get; set; }
    }

    public partial class SuperelevationCurve
    {
        public double PvStation { get; set; }
    }
}
