// Stand-in for the Civil 3D COM automation names (Autodesk.AECC.Interop.Land) that the parcel
// nodes use, as plain .NET classes over the parcel stand-in: its loops and segments, statistics,
// site, and user-defined property classifications kept per drawing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Autodesk.AutoCAD.DatabaseServices;
using Db = Autodesk.Civil.DatabaseServices;

namespace Autodesk.AECC.Interop.Land
{
    public enum AeccUDPClassificationApplyWay { aeccApplyWayNone = 0, aeccApplyWayAllLoaded = 1, aeccApplyWayCustom = 2 }

    public class AeccParcel
    {
        private readonly Db.Parcel parcel;
        internal AeccParcel(Db.Parcel parcel) { this.parcel = parcel; }
        public string Name => parcel.Name;
        public int Number => parcel.Number;
        public object ParcelLoops => new AeccParcelLoops(parcel);
        public object Database => AeccDatabase.Of(parcel.Database);
        public object Parent => new AeccSite(parcel.SiteId);
        public AeccParcelStatistics Statistics => new AeccParcelStatistics { Area = parcel.Area, Perimeter = parcel.Perimeter };
        public object GetUserDefinedPropertyValue(string propertyName) => parcel.UserDefinedValues.TryGetValue(propertyName, out object v) ? v : null;
        public void SetUserDefinedPropertyValue(string propertyName, object value) => parcel.UserDefinedValues[propertyName] = value;
    }

    public class AeccParcelStatistics
    {
        public double Area { get; internal set; }
        public double Perimeter { get; internal set; }
    }

    public class AeccParcelLoops : IEnumerable
    {
        private readonly Db.Parcel parcel;
        internal AeccParcelLoops(Db.Parcel parcel) { this.parcel = parcel; }
        public int Count => parcel.Loops.Count;
        public IEnumerator GetEnumerator() => Enumerable.Range(0, Count).Select(i => new AeccParcelLoop(parcel, i)).GetEnumerator();
    }

    public class AeccParcelLoop : IEnumerable
    {
        private readonly List<AeccParcelSegmentElement> segments;
        internal AeccParcelLoop(Db.Parcel parcel, int loop)
        {
            segments = parcel.Segments(loop).Select(s => s.bulge == 0
                ? (AeccParcelSegmentElement)new AeccParcelSegmentLine { StartX = s.start.X, StartY = s.start.Y, EndX = s.end.X, EndY = s.end.Y }
                : new AeccParcelSegmentCurve { StartX = s.start.X, StartY = s.start.Y, EndX = s.end.X, EndY = s.end.Y, Bulge = s.bulge }).ToList();
        }
        public int Count => segments.Count;
        public IEnumerator GetEnumerator() => segments.GetEnumerator();
    }

    public class AeccParcelSegmentElement
    {
        public double StartX { get; internal set; }
        public double StartY { get; internal set; }
        public double EndX { get; internal set; }
        public double EndY { get; internal set; }
    }

    public class AeccParcelSegmentLine : AeccParcelSegmentElement { }

    public class AeccParcelSegmentCurve : AeccParcelSegmentElement
    {
        public double Bulge { get; internal set; }
    }

    /// <summary>A drawing's parcel user-defined property classifications.</summary>
    public class AeccDatabase
    {
        private static readonly ConditionalWeakTable<Database, AeccDatabase> all = new ConditionalWeakTable<Database, AeccDatabase>();
        internal static AeccDatabase Of(Database database) => all.GetValue(database, d => new AeccDatabase());
        public AeccUserDefinedPropertyClassifications ParcelUserDefinedPropertyClassifications { get; } = new AeccUserDefinedPropertyClassifications();
    }

    public class AeccUserDefinedPropertyClassifications
    {
        internal readonly List<AeccUserDefinedPropertyClassification> Items = new List<AeccUserDefinedPropertyClassification>();
        public int Count => Items.Count;
        public AeccUserDefinedPropertyClassification Item(object index) => index is string name ? Items.First(c => c.Name == name) : Items[Convert.ToInt32(index)];

        public AeccUserDefinedPropertyClassification Add(string name)
        {
            var classification = new AeccUserDefinedPropertyClassification { Name = name };
            Items.Add(classification);
            return classification;
        }
    }

    public class AeccUserDefinedPropertyClassification
    {
        public AeccUserDefinedPropertyClassification() { UserDefinedProperties = new AeccUserDefinedProperties(this); }
        public string Name { get; set; }
        public AeccUserDefinedProperties UserDefinedProperties { get; }
    }

    public class AeccUserDefinedProperties
    {
        private readonly AeccUserDefinedPropertyClassification classification;
        private readonly List<AeccUserDefinedProperty> items = new List<AeccUserDefinedProperty>();
        internal AeccUserDefinedProperties(AeccUserDefinedPropertyClassification classification) { this.classification = classification; }
        public int Count => items.Count;
        public AeccUserDefinedProperty Item(object index) => index is string name ? items.First(p => p.Name == name) : items[Convert.ToInt32(index)];

        public AeccUserDefinedProperty Add(string name)
        {
            var property = new AeccUserDefinedProperty { Name = name, Classification = classification };
            items.Add(property);
            return property;
        }
    }

    public class AeccUserDefinedProperty
    {
        public string Name { get; internal set; }
        public AeccUserDefinedPropertyClassification Classification { get; internal set; }
    }

    public class AeccSite
    {
        internal AeccSite(ObjectId siteId) { Parcels = new AeccParcels(siteId); }
        public AeccParcels Parcels { get; }
    }

    public class AeccParcels
    {
        /// <summary>
        /// The site id is ignored here, and AeccParcel.Parent builds a new site, so a
        /// classification set through one Parent is not seen through the next; in Civil 3D the
        /// classification set on a site's parcels stays with that site.
        /// </summary>
        internal AeccParcels(ObjectId siteId) { Properties = new AeccParcelsProperties(); }
        public AeccParcelsProperties Properties { get; }
    }

    /// <summary>Which classifications the site's parcels show: the last one applied, and how.</summary>
    public class AeccParcelsProperties
    {
        public AeccUDPClassificationApplyWay ApplyWay { get; private set; }
        public AeccUserDefinedPropertyClassification Classification { get; private set; }

        public void SetUserDefinedPropertyClassification(AeccUDPClassificationApplyWay applyWay, AeccUserDefinedPropertyClassification classification)
        {
            ApplyWay = applyWay;
            Classification = classification;
        }
    }
}
