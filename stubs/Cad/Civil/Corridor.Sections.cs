// Stand-in for the corridor part of Autodesk.Civil.DatabaseServices that the section checks read:
// a corridor's baselines hold the assemblies applied along them, each applied at a station with
// its links (codes, the subassembly they belong to, their points as station/offset/elevation to
// the baseline); a corridor section along a sample line names its corridor and takes its points
// from the links there; the subassemblies
// know their side. Links by code and the assembly in force at a station are looked up for real.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public enum SubassemblySideType { Left = 0, Right = 1, None = 2, kLeft = 0, kRight = 1 }

    /// <summary>A subassembly of an assembly: its name and the side of the baseline it builds.</summary>
    public partial class Subassembly : Entity
    {
        public override string Name { get; set; }
        public SubassemblySideType Side { get; set; }
    }

    public class AppliedSubassembly
    {
        public ObjectId SubassemblyId { get; set; }
    }

    public class CalculatedPoint
    {
        /// <summary>X station, Y offset, Z elevation, relative to the baseline.</summary>
        public Point3d StationOffsetElevationToBaseline { get; set; }
        public List<string> CorridorCodes { get; } = new List<string>();
    }

    public class CalculatedLink
    {
        public List<string> CorridorCodes { get; } = new List<string>();
        public AppliedSubassembly SubassemblyBelongedTo { get; set; }
        public List<CalculatedPoint> CalculatedPoints { get; } = new List<CalculatedPoint>();
    }

    public class CalculatedLinkCollection : List<CalculatedLink>
    {
        public CalculatedLinkCollection() { }
        public CalculatedLinkCollection(IEnumerable<CalculatedLink> links) : base(links) { }
    }

    /// <summary>An assembly applied at one station of a baseline.</summary>
    public partial class AppliedAssembly
    {
        public double Station { get; set; }
        public CalculatedLinkCollection Links { get; } = new CalculatedLinkCollection();
        public CalculatedLinkCollection GetLinksByCode(string code) => new CalculatedLinkCollection(Links.Where(l => l.CorridorCodes.Contains(code)));
    }

    public class Baseline
    {
        public ObjectId AlignmentId { get; set; }
        public List<AppliedAssembly> AppliedAssemblies { get; } = new List<AppliedAssembly>();

        /// <summary>The assembly applied at the station, else the last one applied before it (the first when none is).</summary>
        public AppliedAssembly GetAppliedAssemblyAtStation(double station) =>
            AppliedAssemblies.OrderBy(a => a.Station).LastOrDefault(a => a.Station <= station + 1e-6) ?? AppliedAssemblies.OrderBy(a => a.Station).FirstOrDefault()
            ?? throw new ArgumentException("no assembly applied at station " + station);
    }

    public class BaselineCollection : List<Baseline> { }

    /// <summary>A section of a corridor along a sample line.</summary>
    public class CorridorSection : Section
    {
        /// <summary>The corridor is the section's source.</summary>
        public ObjectId CorridorId { get => SourceId; set => SourceId = value; }
        public double Station { get; set; }
        public ObjectId GetCorridor() => CorridorId;

        /// <summary>The links of the corridor's assemblies at the station, each a run of points at (offset, elevation); a run's last point has no segment (-1).</summary>
        public override SectionPointCollection SectionPoints
        {
            get
            {
                var points = new SectionPointCollection();
                var corridor = (Corridor)CorridorId.GetObject(OpenMode.ForRead);
                foreach (CalculatedLink link in corridor.Baselines.Where(b => b.AppliedAssemblies.Count > 0).SelectMany(b => b.GetAppliedAssemblyAtStation(Station).Links))
                    for (int i = 0; i < link.CalculatedPoints.Count; i++)
                    {
                        Point3d p = link.CalculatedPoints[i].StationOffsetElevationToBaseline;
                        points.Add(new SectionPoint(new Point3d(p.Y, p.Z, 0), i + 1 < link.CalculatedPoints.Count ? points.Count + 1 : -1));
                    }
                return points;
            }
        }
    }

    /// <summary>One source of a sample line group's sections (a corridor, a surface): the sections made from it.</summary>
    public class SectionSource
    {
        internal readonly List<ObjectId> Sections = new List<ObjectId>();
        public ObjectId SourceId { get; internal set; }
        public ObjectIdCollection GetSectionIds() => new ObjectIdCollection(Sections.ToArray());
    }

    public static class SampleLineGroupExtensions
    {
        /// <summary>The sample lines of the group, in station order.</summary>
        public static ObjectIdCollection GetSampleLineIds(this SampleLineGroup group) =>
            new ObjectIdCollection(group.Database.Objects.OfType<SampleLine>().Where(l => l.GroupId == group.ObjectId).OrderBy(l => l.Station).Select(l => l.ObjectId).ToArray());

        /// <summary>The group's sections grouped by what they were made from.</summary>
        public static IEnumerable<SectionSource> GetSectionSources(this SampleLineGroup group)
        {
            var sources = new List<SectionSource>();
            foreach (ObjectId line in group.GetSampleLineIds())
                foreach (ObjectId id in ((SampleLine)id0(line)).GetSectionIds())
                {
                    var section = (Section)id0(id);
                    ObjectId from = section is CorridorSection cs ? cs.CorridorId : section.SourceId;
                    SectionSource source = sources.FirstOrDefault(s => s.SourceId == from);
                    if (source == null)
                        sources.Add(source = new SectionSource { SourceId = from });
                    source.Sections.Add(id);
                }
            return sources;
        }

        private static DBObject id0(ObjectId id) => id.Object;
    }
}
