// Stand-in for the profile views of Autodesk.Civil.DatabaseServices and the styles they draw with
// (Autodesk.Civil.DatabaseServices.Styles): a view of an alignment's profiles placed at a point,
// its elevation range, band items, graph overrides and the label groups of its profiles; profile,
// view, band set, band and label styles with their display styles. They hold what is set on
// them; the view converts station/elevation to drawing X/Y and back at 1:1 from its origin and
// lowest elevation. Nothing is drawn.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>The host's run-time classes by name.</summary>
    public static class SystemObjects
    {
        public static ClassDictionaryLookup ClassDictionary { get; } = new ClassDictionaryLookup();
    }

    public class ClassDictionaryLookup
    {
        public RXClass this[string name] => new RXClass(name);
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public enum ElevationRangeType { Automatic = 0, UserSpecified = 1 }

    public enum BandType { ProfileData = 1, VerticalGeometry = 2, HorizontalGeometry = 3, Superelevation = 4, SectionData = 5, PipeNetwork = 6 }

    public partial class ProfileView
    {
        public ObjectId AlignmentId { get; set; }
        public Point3d Location { get; set; }
        public string Description { get; set; }
        public ElevationRangeType ElevationRangeMode { get; set; }
        public double ElevationMin { get; set; }
        public double ElevationMax { get; set; }
        public double StationStart { get => stationStart ?? (AlignmentId.Object as Alignment)?.StartingStation ?? 0; set => stationStart = value; }
        public ProfileViewBands Bands { get; } = new ProfileViewBands();
        public ProfileOverrideCollection GraphOverrides => new ProfileOverrideCollection(this);
        internal readonly List<ProfileOverride> Overrides = new List<ProfileOverride>();

        /// <summary>Makes a view of the named alignment's profiles at the point.</summary>
        public static ObjectId Create(CivilDocument document, string name, string bandSetName, string alignmentName, Point3d location)
        {
            // The document and bandSetName arguments are not used: the view goes into the active
            // document's database with no bands. Civil 3D applies the band set named by
            // bandSetName.
            Database db = AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            Alignment alignment = db.Objects.OfType<Alignment>().FirstOrDefault(a => a.Name == alignmentName) ?? throw new ArgumentException("no alignment " + alignmentName);
            var view = new ProfileView { Name = name, AlignmentId = alignment.ObjectId, Location = location };
            db.ModelSpace.AppendEntity(view);
            return view.ObjectId;
        }

        public void FindXYAtStationAndElevation(double station, double elevation, ref double x, ref double y)
        {
            x = Location.X + station - StationStart;
            y = Location.Y + elevation - ElevationMin;
        }

        public bool FindStationAndElevationAtXY(double x, double y, ref double station, ref double elevation)
        {
            station = StationStart + x - Location.X;
            elevation = ElevationMin + y - Location.Y;
            Alignment a = AlignmentId.Object as Alignment;
            // Inside the view: within the alignment's stations and, where a range is set, its elevations.
            return (a == null || (station >= a.StartingStation - 1e-9 && station <= a.EndingStation + 1e-9))
                && (ElevationRangeMode != ElevationRangeType.UserSpecified || (elevation >= ElevationMin - 1e-9 && elevation <= ElevationMax + 1e-9));
        }
    }

    public class ProfileOverride
    {
        public ObjectId ProfileId { get; internal set; }
        public bool Draw { get; set; } = true;
    }

    public abstract class GraphOverrideCollection<T> : IEnumerable<T>
    {
        public abstract IEnumerator<T> GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>One override for each profile of the view's alignment.</summary>
    public class ProfileOverrideCollection : GraphOverrideCollection<ProfileOverride>
    {
        private readonly ProfileView view;
        internal ProfileOverrideCollection(ProfileView view)
        {
            this.view = view;
            foreach (Profile p in view.Database?.Objects.OfType<Profile>().Where(p => p.AlignmentId == view.AlignmentId) ?? Enumerable.Empty<Profile>())
                if (!view.Overrides.Any(o => o.ProfileId == p.ObjectId))
                    view.Overrides.Add(new ProfileOverride { ProfileId = p.ObjectId });
        }
        public int Count => view.Overrides.Count;
        public override IEnumerator<ProfileOverride> GetEnumerator() => view.Overrides.GetEnumerator();
    }

    public class ProfileViewBandItem
    {
        public BandType BandType { get; set; }
        public ObjectId BandStyleId { get; set; }
        public ObjectId Profile1Id { get; set; }
        public ObjectId Profile2Id { get; set; }
    }

    public class ProfileViewBandItemCollection : List<ProfileViewBandItem>
    {
        /// <summary>
        /// The band type here is always ProfileData, whatever the style; Civil 3D takes the band
        /// type from the band style.
        /// </summary>
        public void Add(ObjectId styleId) => Add(new ProfileViewBandItem { BandStyleId = styleId, BandType = BandType.ProfileData });

        /// <summary>Adds a band of the named band style of the drawing.</summary>
        public void Add(Database database, BandType bandType, string styleName)
        {
            var style = database.Objects.OfType<BandStyle>().FirstOrDefault(s => s.Name == styleName) ?? throw new ArgumentException("No band style " + styleName);
            Add(new ProfileViewBandItem { BandStyleId = style.ObjectId, BandType = bandType });
        }
    }

    public class ProfileViewBands
    {
        private ProfileViewBandItemCollection bottom = new ProfileViewBandItemCollection();
        public ProfileViewBandItemCollection GetBottomBandItems() => bottom;
        public void SetBottomBandItems(ProfileViewBandItemCollection items) => bottom = items;
    }

    /// <summary>Labels of a profile in a view; the groups are objects of the drawing that know both.</summary>
    public abstract class ProfileLabelGroupBase : LabelBase
    {
        public ObjectId ViewId { get; set; }
        public ObjectId ProfileId { get; set; }
        protected static ObjectIdCollection Of<T>(ObjectId viewId, ObjectId profileId) where T : ProfileLabelGroupBase =>
            new ObjectIdCollection(viewId.Database?.Objects.OfType<T>().Where(g => g.ViewId == viewId && g.ProfileId == profileId).Select(g => g.ObjectId).ToArray() ?? new ObjectId[0]);
        protected static ObjectId Make(ProfileLabelGroupBase group, ObjectId viewId, ObjectId profileId, ObjectId styleId)
        {
            group.ViewId = viewId; group.ProfileId = profileId; group.StyleId = styleId;
            viewId.Database.ModelSpace.AppendEntity(group);
            return group.ObjectId;
        }
    }

    public class ProfileLineLabelGroup : ProfileLabelGroupBase
    {
        public static ObjectIdCollection GetAvailableLabelGroupIds(ObjectId profileViewId, ObjectId profileId) => Of<ProfileLineLabelGroup>(profileViewId, profileId);
        public static ObjectId Create(ObjectId profileViewId, ObjectId profileId, ObjectId styleId) => Make(new ProfileLineLabelGroup(), profileViewId, profileId, styleId);
    }

    public class ProfilePVILabelGroup : ProfileLabelGroupBase
    {
        public static ObjectIdCollection GetAvailableLabelGroupIds(ObjectId profileViewId, ObjectId profileId) => Of<ProfilePVILabelGroup>(profileViewId, profileId);
        public static ObjectId Create(ObjectId profileViewId, ObjectId profileId, ObjectId styleId) => Make(new ProfilePVILabelGroup(), profileViewId, profileId, styleId);
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public enum ProfileDisplayStyleProfileType { Line, Curve, SymmetricalParabola, AsymmetricalParabola, LineExtensions, CircularCurveExtensions, ParabolicCurveExtensions }

    public enum ProfileDataDisplayStyleType { GroundLine, CurveLine, FGLine, VerticalGeomLine, CutLine, DisplayBorder, HGPGraphic, HGPGraphicFBV, HGPGraphicPORP, HGPGraphicPointer, HGPMask, WideningLine }

    public enum LabelStyleComponentType { Text = 1, Line = 2, Block = 3, Tick = 4 }

    /// <summary>How one part of an object is shown.</summary>
    public class DisplayStyle
    {
        public bool Visible { get; set; } = true;
        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByAci, 7);
        public string Linetype { get; set; } = "ByLayer";
        public double LinetypeScale { get; set; } = 1;
    }

    public class ProfileDataDisplayStyle : DisplayStyle { }

    public class ProfileStyle : StyleBase
    {
        private readonly Dictionary<ProfileDisplayStyleProfileType, DisplayStyle> profile = new Dictionary<ProfileDisplayStyleProfileType, DisplayStyle>();
        public DisplayStyle GetDisplayStyleProfile(ProfileDisplayStyleProfileType type) => profile.TryGetValue(type, out DisplayStyle s) ? s : profile[type] = new DisplayStyle();
    }

    public class TickStyle
    {
        public double Size { get; set; }
        public double Interval { get; set; }
    }

    public class AxisTitleStyle
    {
        public string Text { get; set; } = "";
    }

    public class AxisStyle
    {
        public TickStyle MajorTickStyle { get; } = new TickStyle();
        public AxisTitleStyle TitleStyle { get; } = new AxisTitleStyle();
    }

    public class ProfileViewStyle : StyleBase
    {
        public AxisStyle BottomAxis { get; } = new AxisStyle();
        public AxisStyle TopAxis { get; } = new AxisStyle();
    }

    public class ProfileViewBandSetStyle : StyleBase
    {
        public ProfileViewBandItemCollection GetBottomBandSetItems() => BottomItems;
        internal readonly ProfileViewBandItemCollection BottomItems = new ProfileViewBandItemCollection();
    }

    public class BandStyle : StyleBase { }

    /// <summary>A profile data band style: its label styles are made with it.</summary>
    public class ProfileDataBandStyle : BandStyle
    {
        private readonly Dictionary<ProfileDataDisplayStyleType, ProfileDataDisplayStyle> plan = new Dictionary<ProfileDataDisplayStyleType, ProfileDataDisplayStyle>();
        public ProfileDataDisplayStyle GetDisplayStylePlan(ProfileDataDisplayStyleType type) => plan.TryGetValue(type, out ProfileDataDisplayStyle s) ? s : plan[type] = new ProfileDataDisplayStyle();
        public ObjectId HGPLabelStyleId => Label(ref hgp);
        public ObjectId TitleTextLabelStyleId => Label(ref title);
        private LabelStyle hgp, title;
        private ObjectId Label(ref LabelStyle style)
        {
            if (style == null)
            {
                style = new LabelStyle();
                Database.Add(style, this);
                var text = new LabelStyleTextComponent();
                Database.Add(text, style);
            }
            return style.ObjectId;
        }
    }

    public class LabelStyle : StyleBase
    {
        public ObjectIdCollection GetComponents(LabelStyleComponentType type) =>
            new ObjectIdCollection(Database.Objects.OfType<LabelStyleTextComponent>().Where(c => c.OwnerId == ObjectId && type == LabelStyleComponentType.Text).Select(c => c.ObjectId).ToArray());
    }

    /// <summary>A value of a style property that holds it under Value.</summary>
    public class StyleProperty<T>
    {
        public T Value { get; set; }
    }

    public class LabelStyleText
    {
        public StyleProperty<Color> Color { get; } = new StyleProperty<Color>();
        public StyleProperty<string> Contents { get; } = new StyleProperty<string>();
        public StyleProperty<double> Height { get; } = new StyleProperty<double>();
    }

    public class LabelStyleTextComponent : DBObject
    {
        public string Name { get; set; }
        public LabelStyleText Text { get; } = new LabelStyleText();
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class ProfileStyleCollection : StyleCollectionBase
    {
        internal ProfileStyleCollection(Database database, string path) : base(database, path) { Make = () => new ProfileStyle(); }
    }

    public class ProfileViewStyleCollection : StyleCollectionBase
    {
        internal ProfileViewStyleCollection(Database database, string path) : base(database, path) { Make = () => new ProfileViewStyle(); }
    }

    public class ProfileViewBandSetStyleCollection : StyleCollectionBase
    {
        internal ProfileViewBandSetStyleCollection(Database database, string path) : base(database, path) { Make = () => new ProfileViewBandSetStyle(); }
    }

    public class LabelSetStyleCollection : StyleCollectionBase
    {
        internal LabelSetStyleCollection(Database database, string path) : base(database, path) { }
    }
}
