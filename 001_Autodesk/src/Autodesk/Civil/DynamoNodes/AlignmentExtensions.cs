/*
 * Dynamo node functions that read and edit Civil 3D alignments. They cover station formatting,
 * point to station and offset conversion, lists of special stations, sample lines, superelevation
 * and cant queries, sub-entity listing, exploded geometry, and creation of alignments and
 * profiles. Most methods work inside a DocumentContext on the alignment's database or the current
 * document, cast InternalDBObject to the Civil alignment, and log exceptions through Log.Instance,
 * returning NaN, zeros, empty lists or null instead of throwing. Several methods build on others
 * here: GetBearingByPoint goes through GetStationOffsetElevationByPoint, the superelevation add
 * and lookup reread through GetSuperelevationData, and AddSuperByGeometry walks GetSubEntities.
 * The creation methods first return any existing object of the requested name; otherwise they
 * rename a clashing request before creating it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.Settings;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
using CivilAlignment = Autodesk.Civil.DatabaseServices.Alignment;
using CivilProfile = Autodesk.Civil.DatabaseServices.Profile;
using CivilSite = Autodesk.Civil.DatabaseServices.Site;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using DBObject = Autodesk.AutoCAD.DatabaseServices.DBObject;
using Curve = Autodesk.AutoCAD.DatabaseServices.Curve;
using Polyline = Autodesk.AutoCAD.DynamoNodes.Polyline;
using DSPoints = Autodesk.DesignScript.Geometry.Point;
using DSCurve = Autodesk.DesignScript.Geometry.Curve;
using DSCoordinateSystem = Autodesk.DesignScript.Geometry.CoordinateSystem;
using DSArc = Autodesk.DesignScript.Geometry.Arc;
using DSLine = Autodesk.DesignScript.Geometry.Line;


namespace Autodesk.Civil.DynamoNodes
{
    /// <summary>
    /// Extension methods on the Dynamo Alignment wrapper. The class is hidden from the Dynamo
    /// library, and each method marked IsVisibleInDynamoLibrary(true) appears as its own node.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    // ReSharper disable once InconsistentNaming
    public static class AlignmentExtensions
    {
        #region Station/Offset

        /// <summary>
        /// Formats a station with custom numeric formats in which '+' is a literal character and
        /// '0' pads digits. With units "m" three digits follow the plus, so 1234.5 gives
        /// "1+234.500m". Any other units keep two, so 1234.5 with "ft" gives "12+34.50ft", and 5.2
        /// with "" gives "0+05.20". The units text is appended in both cases, and the current
        /// culture supplies the decimal separator.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static string StationFormatting(double station, string units = "", string separator = "+")
        {
            string stationStr = "";
            // The test ignores case, so "M" also selects the three-digit pattern. A null units
            // value would throw here, because the default is an empty string, not null.
            if (units.ToLower() == "m")
            {
                stationStr = string.Format("{0:0+000.000}{1}", station, units);

            }
            else
            {
                stationStr = string.Format("{0:0+00.00}{1}", station, units);
            }

            // Every '+' in the result is replaced, including any inside the units text, so
            // separator " " turns "12+34.50" into "12 34.50".
            return stationStr.Replace("+", separator);
        }
        /// <summary>
        /// Returns the plan coordinates and direction of the point at a station and signed offset,
        /// using PointLocation with the given tolerance. The direction is passed through RadToDeg
        /// before it is stored under Bearing.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Easting", "Northing", "Bearing")]
        public static Dictionary<string,object> GetBearingByStationOffset(this Alignment alignment, double station, double offset, double tolerance = 0.001)
        {
            // The outputs start as NaN and the catch only logs, so a lookup that fails before
            // writing them returns NaN values rather than zeros.
            double x = double.NaN;
            double y = double.NaN;
            double bearing = double.NaN;
            bool isOutOfRange = false;
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    // If the wrapped object is not a Civil alignment, this cast gives null and the
                    // next call throws into the catch, which leaves the NaN result.
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    cAlign.PointLocation(station:station,offset: offset,tolerance:tolerance,xCoordinate: out x, yCoordinate: out y, direction:out bearing);
                    bearing = bearing.RadToDeg();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }

            }

            return new Dictionary<string, object> { { "Easting", x }, { "Northing", y }, { "Bearing", bearing } };
        }

        /// <summary>
        /// Projects the point onto the alignment with GetStationOffsetElevationByPoint, then
        /// evaluates GetBearingByStationOffset at that station and offset. The Elevation and
        /// OutOfRange outputs of the first call are dropped. If the projection fails, the second
        /// call is made with station 0 and offset 0.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Easting", "Northing", "Bearing")]
        public static Dictionary<string, object> GetBearingByPoint(this Alignment alignment, Autodesk.DesignScript.Geometry.Point point, double tolerance = 0.001)
        {
            var stnOffsetElevation = alignment.GetStationOffsetElevationByPoint(point);
            return alignment.GetBearingByStationOffset(Convert.ToDouble( stnOffsetElevation["Station"]), Convert.ToDouble(stnOffsetElevation["Offset"]), tolerance);
        }

        /// <summary>
        /// Finds the station and signed offset of a point's X and Y on the alignment.
        /// StationOffsetAcceptOutOfRange reports through its last argument whether the point lies
        /// beyond the alignment's range, instead of failing on such points.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Station", "Offset", "Elevation", "OutOfRange")]
        public static Dictionary<string, object> GetStationOffsetElevationByPoint(this Alignment alignment, Autodesk.DesignScript.Geometry.Point point)
        {
            // When the lookup fails, the defaults of 0, 0 and false are returned, and callers
            // cannot tell them apart from a point at station 0 on the alignment.
            double station = 0d;
            double offset = 0d;
            // Elevation is the point's own Z; no profile is consulted.
            double elevation = point.Z;
            bool isOutOfRange = false;
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    cAlign.StationOffsetAcceptOutOfRange(point.X,point.Y, out station, out offset, out isOutOfRange);
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }

            }

            return new Dictionary<string, object> { { "Station", station }, { "Offset", offset }, { "Elevation", elevation }, { "OutOfRange", isOutOfRange } };
        }
        #endregion

        #region PI & Geometry Definition

        /// <summary>
        /// Returns the station of each PI, in the order GetStationSet yields them. The station set
        /// gives each PI as a location, so each location is projected back onto the alignment with
        /// StationOffset to recover its station, and the offset is discarded.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static IList<double> PIStations(this Alignment alignment)
        {
            var stations = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    var piStationSet = cAlign.GetStationSet(StationTypes.Pi);
                    foreach (var station in piStationSet)
                    {
                        var loc = station.Location;
                        double stnOut = 0d;
                        double offOut = 0d;
                        // StationOffset writes through ref arguments, which is why the locals are
                        // initialised first.
                        cAlign.StationOffset(loc.X, loc.Y, ref stnOut, ref offOut);
                        stations.Add(stnOut);
                    }
                }
                catch (Exception e)
                {
                    // An exception partway through the loop is logged, and the stations gathered
                    // so far are returned.
                    Log.Instance.Exception(e);
                }
            }
            return stations;

        }
        /// <summary>
        /// Uses the same PI walk as PIStations and also keeps each PI's offset from the projection.
        /// Both lists get one value per pass of the loop, so index i in Station and in Offset
        /// describes the same PI.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Station","Offset")]
        public static Dictionary<string, List<double>> PIStationOffset(this Alignment alignment)
        {
            var stations = new List<double>();
            var out_stations = new List<double>();
            var out_offsets = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    var piStationSet = cAlign.GetStationSet(StationTypes.Pi);
                    foreach (var station in piStationSet)
                    {
                        var loc = station.Location;
                        double stnOut = 0d;
                        double offOut = 0d;
                        cAlign.StationOffset(loc.X, loc.Y, ref stnOut, ref offOut);
                        out_stations.Add(stnOut);
                        out_offsets.Add(offOut);
                    }
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return new Dictionary<string, List<double>> { { "Station", out_stations }, { "Offset", out_offsets } } ;

        }
        /// <summary>
        /// Returns each PI as a DesignScript point built from its X and Y only. Point.ByCoordinates
        /// with two values sets Z to 0, so the points lie in the XY plane.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static IList<Autodesk.DesignScript.Geometry.Point> PIPoints(this Alignment alignment)
        {
            var pis = new List<Autodesk.DesignScript.Geometry.Point>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    var piStationSet = cAlign.GetStationSet(StationTypes.Pi);
                    foreach (var station in piStationSet)
                    {
                        var loc = station.Location;
                        pis.Add(Autodesk.DesignScript.Geometry.Point.ByCoordinates(loc.X, loc.Y));
                    }
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }

            }
            return pis;

        }

        /// <summary>
        /// Reverses the alignment's direction after copying each FG profile into a new layout
        /// profile named with "_Reverse", whose PVIs sit at mirrored stations. The source profiles
        /// stay in place, and profiles of other types get no copy. The same wrapper object is
        /// returned whether or not any step failed.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static Alignment Reverse(this Alignment alignment)
        {
            var piStations = new List<double>();
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            using (var docContext = new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    // Opens the alignment for write, since Reverse at the end of the method
                    // modifies it.
                    cAlign.UpgradeOpen();

                    var profileIds = cAlign.GetProfileIds();
                    foreach (var profId in profileIds)
                    {
                        try
                        {
                            // Each profile is handled in its own try, so a profile that fails is
                            // logged and the next one is still copied.
                            var profile = docContext.Transaction.GetObject(profId, OpenMode.ForWrite) as CivilProfile;
                            Log.Instance.Info($"{profile.Name}: {profile.ProfileType.ToString()}");
                            // Only profiles of type FG are copied; the log line above still
                            // records the name and type of every profile.
                            if (profile.ProfileType != ProfileType.FG)
                                continue;
                            var profileStyle = docContext.Transaction.GetObject(profile.StyleId, OpenMode.ForRead) as ProfileStyle;

                            // The copy uses the first profile label set style in the drawing, not
                            // the source profile's label set.
                            var profileLabelSet = docContext.Transaction.GetObject(civilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles.FirstOrDefault(), OpenMode.ForRead) as ProfileLabelSetStyle;

                            // CreateByLayout is called with names: the copy is attached to this
                            // alignment by its name and takes the source profile's layer and style
                            // names.
                            var profileId = CivilProfile.CreateByLayout(profile.Name + "_Reverse", civilDoc, cAlign.Name, profile.Layer, profileStyle.Name, profileLabelSet.Name);
                            var revProfile = docContext.Transaction.GetObject(profileId, OpenMode.ForWrite) as CivilProfile;

                            // Walks the profile's entities from FirstEntity along EntityAfter. The
                            // loop has no other exit, so it ends only when reading an entity or
                            // its successor throws.
                            uint curEnt = profile.Entities.FirstEntity;
                            // Mirroring uses the sum of start and end: station s maps to start +
                            // end - s. On an alignment from 100 to 600, a PVI at 200 lands at 500,
                            // and the two ends swap.
                            var curSum = cAlign.StartingStation + cAlign.EndingStation;
                            while (true)
                            {
                                try
                                {
                                    var sub = profile.Entities.EntityAtId(curEnt);
                                    if (sub is ProfileParabolaAsymmetric)
                                    {
                                        var curSub = sub as ProfileParabolaAsymmetric;
                                        var newStation = curSum - curSub.PVIStation;

                                        // The mirrored station is clamped into the alignment's
                                        // range. On a 100 to 600 alignment, a source station of
                                        // 650 maps to 50 and is raised to 100.
                                        if (newStation < cAlign.StartingStation)
                                            newStation = cAlign.StartingStation;
                                        else if (newStation > cAlign.EndingStation)
                                            newStation = cAlign.EndingStation;
                                        Log.Instance.Info($"{newStation}");
                                        // Each PVI is added in its own try, so a PVI the new
                                        // profile rejects is logged and the walk goes on with the
                                        // next entity.
                                        try
                                        {
                                            // Mirroring the station swaps the lengths before
                                            // and after the PVI.
                                            revProfile.PVIs.AddPVIAsymParabola(newStation, curSub.PVIElevation, curSub.AsymmetricLength2, curSub.AsymmetricLength1);
                                        }
                                        catch (Exception e)
                                        {
                                            Log.Instance.Exception(e);
                                        }
                                    }
                                    else if (sub is ProfileParabolaSymmetric)
                                    {
                                        // A symmetric parabola keeps its single Length; only its
                                        // PVI station moves.
                                        var curSub = sub as ProfileParabolaSymmetric;
                                        var newStation = curSum - curSub.PVIStation;
                                        if (newStation < cAlign.StartingStation)
                                            newStation = cAlign.StartingStation;
                                        else if (newStation > cAlign.EndingStation)
                                            newStation = cAlign.EndingStation;
                                        Log.Instance.Info($"{newStation}");
                                        try
                                        {
                                            revProfile.PVIs.AddPVISymParabola(newStation, curSub.PVIElevation, curSub.Length);
                                        }
                                        catch (Exception e)
                                        {
                                            Log.Instance.Exception(e);
                                        }
                                    }
                                    else if (sub is ProfileCircular)
                                    {
                                        // A circular curve is rebuilt from its mirrored PVI
                                        // station, its PVI elevation and its radius.
                                        var curSub = sub as ProfileCircular;
                                        var newStation = curSum - curSub.PVIStation;
                                        if (newStation < cAlign.StartingStation)
                                            newStation = cAlign.StartingStation;
                                        else if (newStation > cAlign.EndingStation)
                                            newStation = cAlign.EndingStation;
                                        Log.Instance.Info($"{newStation}");
                                        try
                                        {
                                            revProfile.PVIs.AddPVIArc(newStation, curSub.PVIElevation, curSub.Radius);
                                        }
                                        catch (Exception e)
                                        {
                                            Log.Instance.Exception(e);
                                        }
                                    }
                                    else if (sub is ProfileTangent)
                                    {
                                        // A tangent contributes two plain PVIs, one for each end,
                                        // each at its mirrored station with that end's elevation.
                                        var curSub = sub as ProfileTangent;
                                        var newStationStart = curSum - curSub.StartStation;
                                        if (newStationStart < cAlign.StartingStation)
                                            newStationStart = cAlign.StartingStation;
                                        else if (newStationStart > cAlign.EndingStation)
                                            newStationStart = cAlign.EndingStation;
                                        Log.Instance.Info($"{newStationStart}");
                                        try
                                        {
                                            revProfile.PVIs.AddPVI(newStationStart, curSub.StartElevation);
                                        }
                                        catch (Exception e)
                                        {
                                            Log.Instance.Exception(e);
                                        }

                                        // Mirroring reverses the order of the ends: a tangent from
                                        // 150 to 300 on a 100 to 600 alignment gives PVIs at 550
                                        // and then 400.
                                        var newStationEnd = curSum - curSub.EndStation;
                                        if (newStationEnd < cAlign.StartingStation)
                                            newStationEnd = cAlign.StartingStation;
                                        else if (newStationEnd > cAlign.EndingStation)
                                            newStationEnd = cAlign.EndingStation;
                                        Log.Instance.Info($"{newStationEnd}");
                                        try
                                        {
                                            revProfile.PVIs.AddPVI(newStationEnd, curSub.EndElevation);
                                        }
                                        catch (Exception e)
                                        {
                                            Log.Instance.Exception(e);
                                        }
                                    }

                                    // Moving to the next entity has its own try, so a throwing
                                    // EntityAfter breaks out of the walk without an error being
                                    // logged.
                                    try
                                    {
                                        curEnt = sub.EntityAfter;
                                    }
                                    catch
                                    {
                                        break;
                                    }
                                }
                                catch (Exception e)
                                {
                                    // Any other failure on an entity is logged and stops the walk
                                    // for this profile, and the PVIs added so far stay in the
                                    // copy.
                                    Log.Instance.Exception(e);
                                    break;
                                }
                            }

                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }
                    // The alignment is reversed only after every profile copy is built, so the
                    // source profiles and their entity stations are all read in the original
                    // direction.
                    cAlign.Reverse();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            // The input wrapper is returned; it refers to the same alignment, now reversed.
            return alignment;

        }
        #endregion

        #region Geometry Info

        /// <summary>
        /// Lists the distinct raw stations in the alignment's Superelevation station set, in
        /// ascending order. Grouping by RawStation and taking each group's first entry removes
        /// duplicates, so a set holding 100, 50 and 100 gives [50, 100].
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<double> SuperTransStations(this Alignment alignment)
        {
            var supertransStations = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;

                    // The whole query runs before the assignment, so a failure leaves the empty
                    // list rather than a partial one.
                    supertransStations = cAlign.GetStationSet(StationTypes.Superelevation).GroupBy(i => i.RawStation)
                        .Select(j => j.FirstOrDefault().RawStation).OrderBy(s => s).ToList();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return supertransStations;
        }
        /// <summary>
        /// Uses the same distinct, sorted raw-station query, over the CurveIncrement station set.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<double> CurveAtIncrement(this Alignment alignment)
        {
            var curves = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    curves = cAlign.GetStationSet(StationTypes.CurveIncrement).GroupBy(i => i.RawStation)
                        .Select(j => j.FirstOrDefault().RawStation).OrderBy(s => s).ToList();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return curves;
        }
        /// <summary>
        /// Uses the same distinct, sorted raw-station query, over the CurveInflection station set.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<double> CurveByCurvature(this Alignment alignment)
        {
            var curves = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    curves = cAlign.GetStationSet(StationTypes.CurveInflection).GroupBy(i => i.RawStation)
                        .Select(j => j.FirstOrDefault().RawStation).OrderBy(s => s).ToList();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return curves;
        }

        /// <summary>
        /// Returns one entry per station equation, in the order of the StationEquations collection,
        /// as four lists read together by index: raw back station, back station, ahead station and
        /// the equation type as text. An alignment with no equations gives four empty lists.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("RawBack","Back","Ahead","Type")]
        public static Dictionary<string, object> GetStationEquations(this Alignment alignment)
        {
            var result = new Dictionary<string, object>();
            var rawStationBack = new List<double>();
            var stationBack = new List<double>();
            var stationAhead = new List<double>();
            var equationType = new List<string>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    foreach (var eqn in cAlign.StationEquations)
                    {
                        rawStationBack.Add(eqn.RawStationBack);
                        stationBack.Add(eqn.StationBack);
                        stationAhead.Add(eqn.StationAhead);
                        equationType.Add(eqn.EquationType.ToString());
                    }
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return new Dictionary<string, object>
            {
                {"RawBack",rawStationBack },
                {"Back",stationBack },
                {"Ahead",stationAhead },
                {"Type",equationType }
            };
        }
        /// <summary>
        /// Returns wrappers for the child offset alignments by resolving the handle of each child
        /// id through SelectionByQuery. Reading the ids is outside any try, so a failure there
        /// reaches the caller. Each handle lookup has its own try: a lookup that throws is logged
        /// and skipped, while one that resolves to something other than an Alignment adds null.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static List<Alignment> GetOffsetAlignments(this Alignment alignment)
        {
            List<Alignment> alignments = new List<Alignment>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;
                var ids = cAlign.GetChildOffsetAlignmentIds();
                foreach (var id in ids)
                {
                    try
                    {
                        var align = SelectionByQuery.GetObjectByObjectHandle(id.Handle.ToString()) as Alignment;

                        alignments.Add(align);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }
                }
            }
            return alignments;
        }

        /// <summary>
        /// Returns the distinct, sorted raw stations of the OffsetTargetCurve station set, using
        /// the same query as SuperTransStations.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<double> OffsetTargetCurve(this Alignment alignment)
        {
            var curves = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    curves = cAlign.GetStationSet(StationTypes.OffsetTargetCurve).GroupBy(i => i.RawStation)
                        .Select(j => j.FirstOrDefault().RawStation).OrderBy(s => s).ToList();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return curves;
        }
        /// <summary>
        /// Returns the distinct, sorted raw stations of the RangeEnd station set.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<double> RangeEnd(this Alignment alignment)
        {
            var rangeEnds = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    rangeEnds = cAlign.GetStationSet(StationTypes.RangeEnd).GroupBy(i => i.RawStation)
                        .Select(j => j.FirstOrDefault().RawStation).OrderBy(s => s).ToList();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return rangeEnds;
        }
        /// <summary>
        /// Returns the distinct, sorted raw stations of the RangeStart station set.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<double> RangeStart(this Alignment alignment)
        {
            var rangeStarts = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    rangeStarts = cAlign.GetStationSet(StationTypes.RangeStart).GroupBy(i => i.RawStation)
                        .Select(j => j.FirstOrDefault().RawStation).OrderBy(s => s).ToList();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return rangeStarts;
        }
        #endregion


        /// <summary>
        /// Collects the station of every sample line in every sample line group on the alignment,
        /// keyed by group name and listed in the order GetSampleLineIds yields them. Given a known
        /// name, it returns just that group's List&lt;double&gt;. Otherwise, or when the name is
        /// unknown, it returns the whole dictionary, so the result type depends on the input.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static object GetSampleLineStations(this Alignment alignment, string name = "")
        {
            Dictionary<string, List<double>> sampleLineGroupStationsResult = new Dictionary<string, List<double>>();
            using (DocumentContext docContext = new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    foreach (ObjectId sampleLineGroupId in cAlign.GetSampleLineGroupIds())
                    {
                        // Null group ids are skipped rather than opened.
                        if (sampleLineGroupId == ObjectId.Null)
                            continue;

                        var sampleLineGroup = docContext.Transaction.GetObject(sampleLineGroupId, OpenMode.ForWrite) as SampleLineGroup;

                        List<double> sampleLineStationsResult = new List<double>();
                        foreach (ObjectId sampleLineId in sampleLineGroup.GetSampleLineIds())
                        {
                            var sampleLine = docContext.Transaction.GetObject(sampleLineId, OpenMode.ForRead) as SampleLine;
                            // Ids that do not open as a SampleLine are skipped, so a group's list
                            // can be shorter than its id count.
                            if (sampleLine != null)
                                sampleLineStationsResult.Add(sampleLine.Station);
                        }
                        // Dictionary.Add throws on a second group with the same name. The catch
                        // logs it, and the groups read before it remain in the result.
                        sampleLineGroupStationsResult.Add(sampleLineGroup.Name, sampleLineStationsResult);
                    }
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            // Any non-empty name passes this test, including one made only of spaces. A missing
            // group logs a warning and falls through to return the full dictionary.
            if (!string.IsNullOrEmpty(name) || !string.IsNullOrWhiteSpace(name))
            {
                if (!sampleLineGroupStationsResult.ContainsKey(name))
                {
                    Log.Instance.Warning($"The Sample Line Group {name} could not be found");

                }
                else
                {
                    return sampleLineGroupStationsResult[name];
                }
            }

            return sampleLineGroupStationsResult;
        }

        /// <summary>
        /// Adds one sample line at a station to the named group of this alignment, creating the
        /// group if no group has that name, and returns whether the line was added. The line runs
        /// between the points at offsets -leftWidth and +rightWidth from the station.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static bool SampleLineByStation(this Alignment alignment, string group, double station, string sampleLinePrefix = "SL", double rightWidth = 20.0, double leftWidth = 20.0)
        {
            List<double> stationsResult = new List<double>();
            // Negative widths fall back to 20.0. Zero is kept, so a zero width puts that end of
            // the line on the alignment itself.
            rightWidth = rightWidth >= 0.0 ? rightWidth : 20.0;
            leftWidth = leftWidth >= 0.0 ? leftWidth : 20.0;

            bool success = true;
            using (DocumentContext docContext = new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    SampleLineGroup sampleLineGroup = null;
                    // The first group whose name equals group is used; the string comparison is
                    // case-sensitive.
                    foreach (ObjectId sampleLineGroupId in cAlign.GetSampleLineGroupIds())
                    {
                        if (sampleLineGroupId == ObjectId.Null)
                            continue;

                        var sampleLineGroup2 = docContext.Transaction.GetObject(sampleLineGroupId, OpenMode.ForWrite) as SampleLineGroup;
                        if (sampleLineGroup2.Name != group)
                            continue;

                        sampleLineGroup = sampleLineGroup2;
                        break;
                    }

                    if (sampleLineGroup == null)
                    {
                        // When no group matches, a new one with the requested name is created
                        // under this alignment and opened for write.
                        var newSampleLineGroupId = SampleLineGroup.Create(group, cAlign.ObjectId);
                        sampleLineGroup = (SampleLineGroup)docContext.Transaction.GetObject(newSampleLineGroupId, OpenMode.ForWrite);
                    }

                    // The count taken before the add decides the name: with three lines already in
                    // the group and prefix "SL", the new line is "SL-4".
                    int sampleLineCount = sampleLineGroup.GetSampleLineIds().Count;

                    foreach (var sampleLineGroupId in sampleLineGroup.GetSampleLineIds())
                    {

                        var sampleLine = (SampleLine)docContext.Transaction.GetObject(sampleLineGroupId, OpenMode.ForRead);
                        // A station already sampled in the group, within Utilities.TOLERANCE,
                        // returns false before anything is created.
                        if (Math.Abs(sampleLine.Station - station) < Utilities.TOLERANCE)
                        {
                            Log.Instance.Add($"SampleLineByStation ERROR: Station {station} was already sampled in this group");
                            return false;
                        }
                    }

                    // Only the origin of each coordinate system is used; it is flattened to a
                    // Point2d to serve as a vertex of the sample line.
                    var leftCoord = alignment.CoordinateSystemByStationOffset(station, -leftWidth);
                    var rightCoord = alignment.CoordinateSystemByStationOffset(station, rightWidth);

                    var leftOffset = leftCoord.Origin;
                    var rightOffset = rightCoord.Origin;

                    var leftOffsetPoint = leftOffset.ToPoint2d();
                    var rightOffsetPoint = rightOffset.ToPoint2d();


                    var sampleLineName = $"{sampleLinePrefix}-{sampleLineCount + 1}";
                    var groupId = sampleLineGroup.ObjectId;
                    // The vertices are added left first, then right.
                    Point2dCollection samlePoints = new Point2dCollection();
                    samlePoints.Add(leftOffsetPoint);
                    samlePoints.Add(rightOffsetPoint);


                    var sampleLineId = SampleLine.Create(sampleLineName, groupId, samlePoints);
                    var newSampleLine = (SampleLine)docContext.Transaction.GetObject(sampleLineId, OpenMode.ForWrite);

                    // The new line takes the first sample line style of the drawing that owns the
                    // context, not a style chosen by the caller.
                    newSampleLine.StyleId = CivilDocument.GetCivilDocument(docContext.Document.Database).Styles.SampleLineStyles[0];

                    // The DesignScript geometry is disposed once its coordinates have been copied
                    // into the Point2d values.
                    leftCoord.Dispose();
                    rightCoord.Dispose();
                    leftOffset.Dispose();
                    rightOffset.Dispose();
                }
                catch (Exception e)
                {
                    // Any exception, including a failed group or line creation, is logged and
                    // makes the result false.
                    Log.Instance.Exception(e);
                    success = false;
                }
            }

            return success;
        }

        /// <summary>
        /// Reads the cross slope of each of the eight superelevation segment types at a station,
        /// passing applySmoothing straight to GetCrossSlopeAtStation. Each read has its own empty
        /// catch, so a segment that cannot be read reports 0.0 without stopping the others. A
        /// returned 0.0 can therefore mean either a level segment or a failed read.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        [MultiReturn( "LeftInLaneCrossSlope","LeftInShoulderCrossSlope", "LeftOutLaneCrossSlope", "LeftOutShoulderCrossSlope","RightInLaneCrossSlope", "RightInShoulderCrossSlope", "RightOutLaneCrossSlope", "RightOutShoulderCrossSlope")]
        public static Dictionary<string, double> GetSlopeAtStation(this Alignment alignment, double station, bool applySmoothing = true)
        {
            double leftInLaneCrossSlope = 0.0, leftInShoulderCrossSlope = 0.0,leftOutLaneCrossSlope = 0.0,leftOutShoulderCrossSlope = 0.0,
                rightInLaneCrossSlope = 0.0, rightInShoulderCrossSlope = 0.0, rightOutLaneCrossSlope = 0.0, rightOutShoulderCrossSlope = 0.0;
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                // The cast is outside the try blocks, but a null result only makes each read
                // inside them fail into its catch, so every slope returns 0.0.
                var cAlign = alignment.InternalDBObject as CivilAlignment;

                try
                {
                    leftInLaneCrossSlope =
                        cAlign.GetCrossSlopeAtStation(station, SuperelevationCrossSegmentType.LeftInLane, applySmoothing);
                }
                catch { }

                try
                {
                    leftInShoulderCrossSlope = cAlign.GetCrossSlopeAtStation(station, 
                        SuperelevationCrossSegmentType.LeftInShoulder, applySmoothing);
                }
                catch
                {
                }
                try
                {
                    leftOutLaneCrossSlope = cAlign.GetCrossSlopeAtStation(station, 
                        SuperelevationCrossSegmentType.LeftOutLane, applySmoothing);
                }
                catch
                {
                }
                try
                {
                    leftOutShoulderCrossSlope = cAlign.GetCrossSlopeAtStation(station, 
                        SuperelevationCrossSegmentType.LeftOutShoulder, applySmoothing);
                }
                catch
                {
                }
                try
                {
                    rightInLaneCrossSlope =
                        cAlign.GetCrossSlopeAtStation(station, SuperelevationCrossSegmentType.RightInLane, applySmoothing);
                }
                catch
                {
                }

                try
                {
                    rightInShoulderCrossSlope = cAlign.GetCrossSlopeAtStation(station,
                        SuperelevationCrossSegmentType.RightInShoulder, applySmoothing);
                }
                catch
                {

                }
                try
                {
                    rightOutLaneCrossSlope = cAlign.GetCrossSlopeAtStation(station,
                        SuperelevationCrossSegmentType.RightOutLane, applySmoothing);
                }
                catch
                {
                }
                try
                {
                    rightOutShoulderCrossSlope = cAlign.GetCrossSlopeAtStation(station, 
                        SuperelevationCrossSegmentType.RightOutShoulder, applySmoothing);
                }
                catch
                {
                }
            }

            return new Dictionary<string, double>
            {
                {"LeftInLaneCrossSlope",leftInLaneCrossSlope },
                {"LeftInShoulderCrossSlope",leftInShoulderCrossSlope },
                {"LeftOutLaneCrossSlope",leftOutLaneCrossSlope },
                {"LeftOutShoulderCrossSlope",leftOutShoulderCrossSlope },
                {"RightInLaneCrossSlope",rightInLaneCrossSlope },
                {"RightInShoulderCrossSlope",rightInShoulderCrossSlope },
                {"RightOutLaneCrossSlope",rightOutLaneCrossSlope },
                {"RightOutShoulderCrossSlope",rightOutShoulderCrossSlope },
            };

        }

        /// <summary>
        /// Lists the cant critical stations of a rail alignment as four lists in collection order:
        /// station, left and right rail elevation differences, and applied cant. Reading each
        /// station's values has an empty catch, but enumerating CANTCriticalStaitons does not, so a
        /// failure there reaches the caller.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        [MultiReturn("Station","LeftRailElevationDifference","RightRailElevationDifference","AppliedCANT")]
        public static Dictionary<string, List<double>> GetCantCriticalStations(this Alignment alignment)
        {
            List<double> cant = new List<double>();
            List<double> lrd = new List<double>();
            List<double> rrd = new List<double>();
            List<double> stations = new List<double>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;

                foreach (var stn in cAlign.CANTCriticalStaitons)
                {
                    try
                    {
                        cant.Add(stn.AppliedCANT);
                        lrd.Add(stn.LeftRailElevationDifference);
                        rrd.Add(stn.RightRailElevationDifference);
                        stations.Add(stn.Station);

                    }
                    catch
                    {

                    }
                }
            }

            return new Dictionary<string, List<double>>
            {
                { "Station",stations },
                {"LeftRailElevationDifference", lrd },
                {"RightRailElevationDifference",rrd },
                {"AppliedCANT",cant }
            };
        }
        /// <summary>
        /// Returns track width, both rail elevation differences, applied cant and a rotation in
        /// degrees for a station. The rotation's size comes from asin(cant / trackWidth), and its
        /// sign from which rail difference is positive for the pivot type. A Center pivot, or a
        /// pivot not matched below, leaves the rotation at 0. Nothing here is caught, so failures
        /// reach the caller.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        [MultiReturn("TrackWidth","LeftRailElevationDifference", "RightRailElevationDifference", "AppliedCANT","Rotation")]
        public static Dictionary<string, object> GetCantInfoAtStation(this Alignment alignment, double station)
        {
            double cant = 0.0, lrd = 0.0, rrd = 0.0, trackWidth = 0.0, rotation = 0.0;
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;

                // For the non-centre pivots, a track width of 0 makes the ratio infinite or NaN,
                // and Asin then returns NaN.
                trackWidth = cAlign.RailAlignmentInfo.TrackWidth;
                var cantInfo = cAlign.RailAlignmentInfo.GetCantInfoAtStation(station);
                cant = cantInfo.AppliedCANT;
                lrd = cantInfo.LeftRailElevationDifference;
                rrd = cantInfo.RightRailElevationDifference;
                if (cantInfo.Pivot == RailAlignmentPivotType.Center)
                {
                    rotation = 0.0;
                }
                else if(cantInfo.Pivot == RailAlignmentPivotType.CenterOfTrack)
                {
                    // The rails differ by the full cant, each half of it off the centre: cant 0.05
                    // on width 1.5 gives asin(0.0333), about 1.9 degrees. A ratio over 1 gives NaN.
                    rotation = Math.Asin(cant / trackWidth);
                    // Under a track-centre pivot, a positive left rail difference makes the
                    // rotation negative; otherwise the rotation is positive.
                    rotation *= lrd > 0.0 ? -1 : 1;
                }else if(cantInfo.Pivot == RailAlignmentPivotType.LeftRail)
                {
                    // A rail pivot uses the full cant over the track width too, so the angle is the
                    // centre-pivot one for the same cant.
                    rotation = Math.Asin(cant / trackWidth);
                    // Under a left-rail pivot, the sign follows the right rail: a positive right
                    // difference gives a positive rotation, for example about +4.0 degrees for
                    // cant 0.1 on width 1.435.
                    rotation *= rrd > 0.0 ? 1 : -1;
                }else if (cantInfo.Pivot == RailAlignmentPivotType.RightRail)
                {
                    // Under a right-rail pivot, the sign follows the left rail, as in the
                    // track-centre case: a positive left difference gives a negative rotation.
                    rotation = Math.Asin(cant / trackWidth);
                    rotation *= lrd > 0.0 ? -1 : 1;
                }


            }
            
            // Rotation is converted with RadToDeg only here, after its sign has been applied.
            return new Dictionary<string, object> { {"TrackWidth",trackWidth },{ "LeftRailElevationDifference", lrd }, { "RightRailElevationDifference", rrd }, { "AppliedCANT", cant } , { "Rotation", rotation.RadToDeg() } };
        }


#region Helix Extensions
        /// <summary>
        /// Returns the instantaneous radius at a station and a Direction of -1, 0 or 1, based on
        /// how the alignment turns across the sub-entity that contains the station. An infinite
        /// radius returns Direction 0 at once. Failures are swallowed, so a radius already read may
        /// come back with Direction 0.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Radius", "Direction")]
        public static Dictionary<string, object> GetInstantaneousRadiusAtStation(this Alignment alignment, double station)
        {
            double radius = 0.0;
            int dir = 0;
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;

                try
                {
                    radius = cAlign.GetInstantaneousRadius(station);
                    if (double.IsInfinity(radius))
                    {
                        dir = 0;
                        return new Dictionary<string, object>()
                            { { "Radius", radius }, { "Direction", dir } };
                    }

                    var entAtS = cAlign.Entities.EntityAtStation(station);
                    var ssCount = entAtS.SubEntityCount;
                    double sss = 0.0, eee = 0.0;
                    double start = 0.0, end = 0.0, length = 0.0;
                    double rad = 0.0;
                    double dff = 0.0;
                    // The first sub-entity whose start to end range contains the station is taken,
                    // so a station on a shared boundary belongs to the earlier one. If none
                    // matches, start and end stay 0.
                    for (int j = 0; j < ssCount; j++)
                    {
                        var sub = entAtS[j];
                        if (sub.StartStation <= station && sub.EndStation >= station)
                        {
                            start = sub.StartStation;
                            end = sub.EndStation;
                            break;
                        }
                    }
                    // Direction is the sign of the Z component of the cross product of the Y axes
                    // at the sub-entity's midpoint and at its start, both taken at offset 0.
                    // Parallel axes give 0.
                    var dirVec = (alignment.CoordinateSystemByStationOffset(0.5 * (end + start), 0.0).YAxis.Cross(
                        alignment.CoordinateSystemByStationOffset(start, 0.0).YAxis)).Z;
                    dir = Math.Sign(dirVec);
                }
                catch { }
            }

            return new Dictionary<string, object>() { { "Radius", radius }, { "Direction", dir } };
        }
#endregion


        /// <summary>
        /// Wraps every sub-entity of the alignment entity at a station as an AlignmentSubEntity.
        /// Each wrapper carries the entity's position in the alignment's entity order and the
        /// sub-entity's own index. Any failure, such as a station with no entity, is swallowed and
        /// returns what was gathered so far, which may be an empty list.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static List<AlignmentSubEntitiesExtensions.AlignmentSubEntity> GetSubEntitiesAtStation(this Alignment alignment, double station)
        {
            List<AlignmentSubEntitiesExtensions.AlignmentSubEntity> subEnts = new List<AlignmentSubEntitiesExtensions.AlignmentSubEntity>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;
                try
                {
                    var ent = cAlign.Entities.EntityAtStation(station);
                    var entIndex = 0;
                    // The entity's order index is found by comparing it with GetEntityByOrder at
                    // each position; if no comparison matches, the index stays 0.
                    for (int i = 0; i < cAlign.Entities.Count; i++)
                    {
                        var entI = cAlign.Entities.GetEntityByOrder(i);
                        if (entI == ent)
                        {
                            entIndex = i;
                            break;
                        }
                    }
                    int count = ent.SubEntityCount;
                    for (int j = 0; j < count; j++)
                    {
                        subEnts.Add(new AlignmentSubEntitiesExtensions.AlignmentSubEntity(cAlign,ent,entIndex,j,ent[j]));
                    }
                }
                catch
                {

                }
            }
            return subEnts;
        }

        /// <summary>
        /// Flattens every sub-entity of every alignment entity into AlignmentSubEntity wrappers
        /// that carry both indexes, going entity by entity in GetEntityByOrder order.
        /// AddSuperByGeometry walks this list. A failure ends the walk silently and returns the
        /// wrappers made so far.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static List<AlignmentSubEntitiesExtensions.AlignmentSubEntity> GetSubEntities(this Alignment alignment)
        {
            List<AlignmentSubEntitiesExtensions.AlignmentSubEntity> subEnts = new List<AlignmentSubEntitiesExtensions.AlignmentSubEntity>();
            using (new DocumentContext(alignment.InternalDBObject.Database))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;
                try
                {
                    var entities = cAlign.Entities;

                    for (int i = 0; i < entities.Count; i++)
                    {
                        var ent = entities.GetEntityByOrder(i);

                        int count = ent.SubEntityCount;
                        
                        for (int j = 0; j < count; j++)
                        {
                            subEnts.Add(new AlignmentSubEntitiesExtensions.AlignmentSubEntity(cAlign, ent, i, j, ent[j]));
                        }

                    }
                }
                catch
                {

                }
            }
            return subEnts;
        }
        /// <summary>
        /// Returns DesignScript curves for the alignment's exploded geometry. The alignment is
        /// exploded, the entities on the requested layer are kept (all of them when layer is
        /// blank), and each kept entity is exploded again into curves. The result has one inner
        /// list per kept entity, which is empty when that entity yields no convertible curve.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static IList<IList<DSCurve>> GetGeometry(this Alignment alignment, string layer = "C-ROAD")
        {
            List<IList<DSCurve>> curveList = new List<IList<DSCurve>>();
            // Works in the active MDI document, locked for the whole read, through an open-close
            // transaction.
            using (DocumentContext.MdiActiveDocument.LockDocument())
            {
                
                var db = DocumentContext.MdiActiveDocument.Database;
                {
                    using (var trans = db.TransactionManager.StartOpenCloseTransaction())
                    {

                        var curAlign = trans.GetObject(
                            alignment.InternalObjectId, OpenMode.ForWrite, false) as CivilAlignment;

                        var explodedAlignment = new DBObjectCollection();
                        // Explode fills the collection with new in-memory entities; they are not
                        // added to the drawing.
                        curAlign.Explode(explodedAlignment);
                        foreach(Entity ent in explodedAlignment.Cast<Entity>())
                        {
                            Log.Instance.Info("Layer: " + ent.Layer);
                            // The layer filter compares names exactly. The default "C-ROAD" keeps
                            // only entities on that layer, and an empty or whitespace layer keeps
                            // them all.
                            if (!string.IsNullOrEmpty(layer) && !string.IsNullOrWhiteSpace(layer))
                            {
                                if (ent.Layer != layer)
                                    continue;
                            }

                            List<DSCurve> curves = new List<DSCurve>();
                            var explodedLine = new DBObjectCollection();
                            ent.Explode(explodedLine);
                            foreach (Entity line in explodedLine.Cast<Entity>())
                            {
                                if(line is Curve)
                                {

                                    // Circles are left out; every other Curve is converted through
                                    // ToCurve.
                                    if (line is Circle)
                                    {
                                        continue;
                                    }
                                    else
                                    {
                                        curves.Add(((Curve)line).ToCurve());
                                    }
                                        
                                }

                            }
                            curveList.Add(curves);
                        }

                    }
                }

            }
            return curveList;
        }

        /// <summary>
        /// Adds a layout profile to this Alignment, or returns the profile of the given name if the Alignment
        /// already has one. Missing styles and label sets are added by name, empty ones use the drawing defaults.
        /// </summary>
        /// <param name="alignment">The Alignment</param>
        /// <param name="profileName">The name of the new profile or the name of the profile if it already exists</param>
        /// <param name="layer">The name of the layer for this profile to be placed on, the default
        ///   is "0"</param>
        /// <param name="style">The name of the style of the new profile</param>
        /// <param name="labelSet">The profile label set of the new profile as defined in the Settings Manager</param>
        /// <returns name="Profile">Profile</returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Profile AddProfileByName(this Alignment alignment, string profileName, string layer = "0", string style = "", string labelSet = "")
        {
            Profile targetProfile = null;
            // A profile on this alignment with exactly this name is returned unchanged, before any
            // document work or style lookup.
            foreach (Profile profile in alignment.Profiles.Cast<Profile>())
            {
                if (profile.Name == profileName)
                {
                    targetProfile = profile;
                    break;
                }
            }

            if (targetProfile != null)
                return targetProfile;

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var bt = (BlockTable)docContext.Transaction.GetObject(
                            docContext.Document.Database.BlockTableId, OpenMode.ForRead, false);

                    var btr = (BlockTableRecord)docContext.Transaction.GetObject(
                        bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);

                    // Counts the CivilProfile objects from the transaction's GetAllObjects whose
                    // names start with profileName. Any match renames the request: it is cut at "
                    // - (" and the count is appended. For example, "FG" with "FG Main" and "FG -
                    // (1)" counted becomes "FG - (2)".
                    int matches = docContext.Transaction.GetAllObjects().Cast<DBObject>().Where(x => x is CivilProfile && ((CivilProfile)x).Name.StartsWith(profileName)).Count();
                    if (matches > 0)
                        profileName = profileName.Split(new string[] { " - (" }, System.StringSplitOptions.None)[0] + string.Format(" - ({0})", matches);


                    Autodesk.AutoCAD.DynamoNodes.Layer dyLayer = null;
                    // Any non-empty layer, whitespace included, is ensured in the drawing and
                    // wrapped; CreateByLayout takes the layer id from this wrapper.
                    if (!string.IsNullOrEmpty(layer) || !string.IsNullOrWhiteSpace(layer))
                    {
                        Autodesk.AutoCAD.DynamoNodes.AutoCADUtility.EnsureLayer(docContext, Utilities.GetLayer(layer));
                        dyLayer = Autodesk.AutoCAD.DynamoNodes.LayerExtensions.ByNameColor(layer, null);

                    }
                    var document = CivilApplication.ActiveDocument;
                   
                    ObjectId styleId;
                    // A blank style uses the profile style id from the drawing's profile settings.
                    // A named style is looked up, and if the lookup throws, a new style with that
                    // name is added.
                    if (string.IsNullOrEmpty(style) || string.IsNullOrWhiteSpace(style))
                    {
                        styleId = document.Settings.GetSettings<SettingsProfile>().StyleSettings.ProfileStyleId.Value;
                    }
                    else
                    {
                        try
                        {
                            styleId = document.Styles.ProfileStyles[style];
                        }
                        catch
                        {
                            styleId = document.Styles.ProfileStyles.Add(style);
                        }
                    }

                    ObjectId profileLabelSetId;
                    // Label sets follow the same rule: a blank name uses the settings default, and
                    // a name whose lookup throws is added as a new profile label set style.
                    if (string.IsNullOrEmpty(labelSet) || string.IsNullOrWhiteSpace(labelSet))
                    {
                        profileLabelSetId = document.Settings.GetSettings<SettingsProfile>().StyleSettings.ProfileLabelSetId.Value;
                    }
                    else
                    {
                        try
                        {
                            profileLabelSetId = document.Styles.LabelSetStyles.ProfileLabelSetStyles[labelSet];
                        }
                        catch
                        {
                            profileLabelSetId = document.Styles.LabelSetStyles.ProfileLabelSetStyles.Add(labelSet);
                        }
                    }
                    


                    var align = (CivilAlignment)docContext.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                    // This CreateByLayout overload takes ids: the alignment, the layer wrapper's
                    // id, and the resolved style and label set ids.
                    ObjectId profileId = CivilProfile.CreateByLayout(profileName, align.Id,dyLayer.Internal().Id, styleId, profileLabelSetId);
                    var profile = docContext.Transaction.GetObject(profileId, OpenMode.ForRead) as CivilProfile;

                   // The profile is found through the wrapper's Profiles by its final name, which
                   // may carry the " - (n)" suffix. If it is not found, First throws, the error is
                   // logged, and the method returns null.
                   targetProfile =  alignment.Profiles.Cast<Profile>().First(x => x.Name == profileName);
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return targetProfile;

        }
        /// <summary>
        /// Adds a profile sampled from the given surface to this Alignment, or returns the profile of the given
        /// name if the Alignment already has one.
        /// </summary>
        /// <param name="alignment">The Alignment</param>
        /// <param name="profileName">The name of the new profile or the name of the profile if it already exists</param>
        /// <param name="surface">The name of the Surface to sample</param>
        /// <param name="style">The name of the profile style of the new profile</param>
        /// <param name="labelSet">The profile label set of the new profile as defined in the Settings Manager</param>
        /// <param name="offset">The profile offset from the alignment for sampling purposes</param>
        /// <param name="sampleStart">The station start value from the sampling source data</param>
        /// <param name="sampleEnd">The station end value from the sampling source data</param>
        /// <param name="layer">The name of the layer for this profile to be placed on, the default
        ///   is "0"</param>
        /// <returns name="Profile">Profile</returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Profile AddProfileBySurface(this Alignment alignment, string profileName, string surface, string style, string labelSet, double offset, double sampleStart, double sampleEnd, string layer = "0")
        {
            // As in AddProfileByName, a profile of exactly this name already on the alignment is
            // returned first.
            Profile targetProfile = null;
            foreach (Profile profile in alignment.Profiles.Cast<Profile>())
            {
                if (profile.Name == profileName)
                {
                    targetProfile = profile;
                    break;
                }
            }

            if (targetProfile != null)
                return targetProfile;

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                AutoCADUtility.EnsureLayer(docContext, Utilities.GetLayer(layer));
                try
                {
                    AutoCADUtility.EnsureLayer(docContext, layer);

                    // Uses the same prefix count and " - (n)" suffix as AddProfileByName.
                    int matches = docContext.Transaction.GetAllObjects().Cast<DBObject>().Where(x => x is CivilProfile && ((CivilProfile)x).Name.StartsWith(profileName)).Count();
                    if (matches > 0)
                        profileName = profileName.Split(new string[] { " - (" }, System.StringSplitOptions.None)[0] + string.Format(" - ({0})", matches);

                    // CreateFromSurface takes names rather than ids for the alignment, surface,
                    // layer, style and label set, and samples the surface at the given offset
                    // between sampleStart and sampleEnd.
                    var profileBySurfaceId = CivilProfile.CreateFromSurface(
                       profileName, CivilApplication.ActiveDocument, alignment.Name, surface,
                       layer, style, labelSet, offset, sampleStart, sampleEnd);

                    var profile = docContext.Transaction.GetObject(profileBySurfaceId, OpenMode.ForRead) as CivilProfile;

                   // The new profile is found again through the wrapper's Profiles by its final
                   // name; any failure leaves the result null.
                   targetProfile =
                       alignment.Profiles.Cast<Profile>().First(x => x.Name == profileName);

                   
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }

            }


            return targetProfile;
        }
        /// <summary>
        /// create an alignment by polyline
        /// </summary>
        /// <param name="name">name of the new Alignment</param>
        /// <param name="polyline">Polyline used to generate the Alignment</param>
        /// <param name="site">Name of the site to place the Alignment in, if not placed into a site an empty string ("") can be put into the node</param>
        /// <param name="layer">Layer to place the Alignment in</param>
        /// <param name="style">Name of the Alignment Style Example: "Basic"</param>
        /// <param name="labelSet">Name of the Label Set Example "_No Labels"</param>
        /// <param name="addCurves">Add curves between tangents template, using the default design speed.  If false, will create a
        /// tangents all alignment</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static Alignment CreateAlignmentByPolyline(string name, Polyline polyline, string site = "",
            string layer = "0", string style = "", string labelSet = "", bool addCurves = true)
        {
            // An alignment that already has this exact name is returned as it is, without touching
            // the polyline.
            Alignment targetAlignment = Selection.AlignmentByName(name, Document.Current);
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            //
            if (targetAlignment != null)
                return targetAlignment;

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                // The layer is ensured before the try, so a failure there reaches the caller.
                AutoCADUtility.EnsureLayer(docContext, Utilities.GetLayer(layer));
                try
                {
                    var bt = (BlockTable)docContext.Transaction.GetObject(
                        Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead, false);

                    var btr = (BlockTableRecord)docContext.Transaction.GetObject(
                        bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                    var plineId = polyline.InternalObjectId;
                    // The input is converted to a Polyline2d, which is appended to model space and
                    // becomes the source. ConvertTo(false) does not hand the original's id over,
                    // so the copy gets its own id. If the cast or the conversion throws, the
                    // original polyline's id is kept.
                    try
                    {
                        Autodesk.AutoCAD.DatabaseServices.Polyline2d pline2D = ((Autodesk.AutoCAD.DatabaseServices.Polyline)polyline.InternalDBObject).ConvertTo(false);

                        plineId = btr.AppendEntity(pline2D);

                        docContext.Transaction.AddNewlyCreatedDBObject(pline2D, true);
                    }
                    catch
                    {
                    }


                    // Options for creating the alignment from the polyline: curves are added
                    // between tangents when addCurves is true, and EraseExistingEntities is set.
                    PolylineOptions pOpts = new PolylineOptions
                    {
                        AddCurvesBetweenTangents = addCurves,
                        EraseExistingEntities = true,
                        PlineId = plineId
                    };

                    // Counts alignments from the transaction's GetAllObjects whose names start
                    // with the requested name; any match gives the name the same " - (n)" suffix
                    // used for profiles.
                    int matches = docContext.Transaction.GetAllObjects().Cast<DBObject>().Where(x => x is CivilAlignment && ((CivilAlignment)x).Name.StartsWith(name)).Count();
                    if (matches > 0)
                        name = name.Split(new string[] { " - (" }, System.StringSplitOptions.None)[0] + string.Format(" - ({0})", matches);

                    var siteId = ObjectId.Null;
                    // A blank style or label set is replaced with the default name from the
                    // drawing's alignment settings, because Create below takes names.
                    if (string.IsNullOrEmpty(style) || string.IsNullOrWhiteSpace(style))
                    {
                        style = civilDoc.Settings.GetSettings<SettingsAlignment>().StyleSettings.AlignmentStyle.Value;
                    }
                    else
                    {
                        try
                        {
                            siteId = civilDoc.Styles.AlignmentStyles[style];
                        }
                        catch
                        {
                            siteId = civilDoc.Styles.AlignmentStyles.Add(style);
                        }
                    }

                    var labelsetId = ObjectId.Null;
                    if (string.IsNullOrEmpty(labelSet) || string.IsNullOrWhiteSpace(labelSet))
                    {
                        labelSet = civilDoc.Settings.GetSettings<SettingsAlignment>().StyleSettings.AlignmentLabelSet.Value;
                    }
                    else
                    {
                        try
                        {
                            labelsetId = civilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles[labelSet];
                        }
                        catch
                        {
                            labelsetId = civilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles.Add(labelSet);
                        }
                    }

                    // Create receives the polyline options and the site, layer, style and label
                    // set as names.
                    var alignmentId = CivilAlignment.Create(CivilApplication.ActiveDocument, pOpts, name, site, layer, style,labelSet);
                    var align = docContext.Transaction.GetObject(alignmentId, OpenMode.ForWrite) as CivilAlignment;
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
                // Return the renamed alignment, otherwise pass the new alignment upon return.
                //
                return Selection.AlignmentByName(name, Document.Current);
            }

        }

        /// <summary>
        /// Maps 2 to Offset, 3 to CurbReturn, 4 to Utility and 5 to Rail; any other value, 1
        /// included, gives Centerline.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        private static AlignmentType GeAlignmentTypeByIndex(int alignmentType)
        {
            var retVal = AlignmentType.Centerline;
            if (alignmentType == 2)
            {
                retVal = AlignmentType.Offset;
            }
            else if (alignmentType == 3)
            {
                retVal = AlignmentType.CurbReturn;
            }
            else if (alignmentType == 4)
            {
                retVal = AlignmentType.Utility;
            }
            else if (alignmentType == 5)
            {
                retVal = AlignmentType.Rail;
            }
            return retVal;
        }
        /// <summary>
        /// Creates an alignment of the chosen type with no polyline or entities, or returns an
        /// existing alignment of the same name. Failures after the type check are logged, and the
        /// method then returns the lookup for the final name.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static Alignment CreateAlignmentPlaceholder(string name, string site = "", string layer = "0",
            string style = "", string labelSet = "", int alignmentType = 1)
        {
            Alignment targetAlignment = Selection.AlignmentByName(name, Document.Current);
            CivilDocument civilDoc = CivilApplication.ActiveDocument;


            if (targetAlignment != null)
                return targetAlignment;

            // Determine the type of alignment
            AlignmentType align;

            // Values outside 1 to 5 throw here, before any document work and outside any try, so
            // the exception reaches the caller; this is why the mapping above only ever gets 1 to
            // 5.
            if (alignmentType < 1 || alignmentType > 5)
                throw new Exception("alignmentType must be an integer between 1 and 5.");

            align = GeAlignmentTypeByIndex(alignmentType);

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var bt = (BlockTable)docContext.Transaction.GetObject(
                        Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead, false);

                    var btr = (BlockTableRecord)docContext.Transaction.GetObject(
                        bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

                    int matches = docContext.Transaction.GetAllObjects().Cast<DBObject>().Where(x => x is CivilAlignment && ((CivilAlignment)x).Name.StartsWith(name)).Count();
                    // Here a name clash is resolved with GetNextUniqueName, not with the " - (n)"
                    // suffix the other creation methods use.
                    if (matches > 0)
                        name = CivilAlignment.GetNextUniqueName( name );

                    var siteId = ObjectId.Null;
                    // A site is matched by exact name among the objects from the transaction's
                    // GetAllObjects. A blank or unmatched site leaves ObjectId.Null, and the
                    // alignment is created without a site.
                    if (!string.IsNullOrEmpty(site) && !string.IsNullOrWhiteSpace(site))
                    {
                        var foundSite = docContext.Transaction.GetAllObjects().Cast<DBObject>().FirstOrDefault(x => x is CivilSite && ((CivilSite)x).Name == site);
                        if (foundSite != null)
                            siteId = foundSite.ObjectId;
                    }
                    AutoCADUtility.EnsureLayer(docContext, Utilities.GetLayer(layer));
                    var dyLayer = Autodesk.AutoCAD.DynamoNodes.LayerExtensions.ByNameColor(layer, null);
                    var styleId = ObjectId.Null;
                    // A blank style or label set takes its id from the alignment settings. A named
                    // one is looked up, and a new one with that name is added if the lookup
                    // throws.
                    if (string.IsNullOrEmpty(style) || string.IsNullOrWhiteSpace(style))
                    {
                        styleId = civilDoc.Settings.GetSettings<SettingsAlignment>().StyleSettings.AlignmentStyleId.Value;
                    }
                    else
                    {
                        try
                        {
                            styleId = civilDoc.Styles.AlignmentStyles[style];
                        }
                        catch
                        {
                            styleId = civilDoc.Styles.AlignmentStyles.Add(style);
                        }
                    }

                    var labelsetId = ObjectId.Null;
                    if (string.IsNullOrEmpty(labelSet) || string.IsNullOrWhiteSpace(labelSet))
                    {
                        labelsetId = civilDoc.Settings.GetSettings<SettingsAlignment>().StyleSettings.AlignmentLabelSetId.Value;
                    }
                    else
                    {
                        try
                        {
                            labelsetId = civilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles[labelSet];
                        }
                        catch (Exception)
                        {
                            labelsetId = civilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles.Add(labelSet);
                        }
                    }

                    Log.Instance.Debug("Name: " + name);
                    Log.Instance.Debug($"SiteId: {siteId}");
                    Log.Instance.Debug($"LayerId: {dyLayer.Internal().Id}");
                    Log.Instance.Debug($"StyleId: {styleId}");
                    Log.Instance.Debug($"LabelSetId: {labelsetId}");
                    Log.Instance.Debug($"AlignmentType: {align}");

                    // This Create overload takes ids and the mapped AlignmentType, and no source
                    // geometry.
                    var alignmentId = CivilAlignment.Create(CivilApplication.ActiveDocument, name, siteId,
                                                       dyLayer.Internal().Id, styleId, labelsetId, align);
                    var align2 = docContext.Transaction.GetObject(alignmentId, OpenMode.ForWrite) as CivilAlignment;
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
                // Return the renamed alignment, otherwise pass the new alignment upon return.
                //
                return Selection.AlignmentByName(name, Document.Current);
            }
        }

        /// <summary>
        /// Returns a list of superelevation data attached to the alignment
        /// </summary>
        /// <param name="alignment"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData> GetSuperelevationData(this Alignment alignment)
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            var data = new List<AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData>();
            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                
                try
                {
                    var bt = docContext.Transaction.GetObject(
                               Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;

                    var btr = docContext.Transaction.GetObject(
                               bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;


                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    // The alignment is opened for write while its critical stations are enumerated
                    // and returned to read afterwards. The wrappers keep references to the
                    // critical station objects and read their values only when a property is asked
                    // for.
                    cAlign.UpgradeOpen();

                    foreach (var se in cAlign.SuperelevationCriticalStations)
                    {
                        // Null entries are logged as errors and skipped, so the list can be
                        // shorter than the collection.
                        if (se != null)
                        {
                            var unit = new AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData(se);
                            data.Add(unit);
                                   
                        }
                        else
                        {
                            Log.Instance.Error("SuperelevationCriticalStation is null");
                        }

                    }
                    cAlign.DowngradeOpen();
                }
                catch(Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return data;
        }

        /// <summary>
        /// Adds one superelevation critical station, parsing its type and region from their enum
        /// names, then returns the wrapper for the first critical station found within
        /// Utilities.TOLERANCE of the station. That may be a station that was already there. If no
        /// station is found, First throws to the caller.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData AddSuperelevationData(this Alignment alignment, double station, string criticalStationType, string attainmentRegionType)
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            
            double startStation = alignment.StartStation;
            double endStation = alignment.EndStation;
            // Start and end are swapped when needed, so the range test below works whichever way
            // the alignment runs.
            if (startStation > endStation)
            {
                startStation = alignment.EndStation;
                endStation = alignment.StartStation;
            }

            // A station is rejected only when it lies outside the range by more than
            // Utilities.TOLERANCE. Since && binds tighter than ||, each end is tested as one pair
            // of conditions.
            if (station < startStation && Math.Abs(station - startStation) > Utilities.TOLERANCE || station > endStation && Math.Abs(station - endStation) > Utilities.TOLERANCE)
            {
                Log.Instance.Error($"Station {station} is not valid for the Alignment {alignment.Name}");
                return null;
            }

            AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData sedata = null;
            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var bt = docContext.Transaction.GetObject(
                               Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;

                    var btr = docContext.Transaction.GetObject(
                               bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;


                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    cAlign.UpgradeOpen();
                    var critStations = cAlign.SuperelevationCriticalStations;
                    // Both parse helpers throw on an unknown name inside the try, so a bad string
                    // is logged and nothing is added.
                    critStations.Add(station, AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData.ParseCriticalStationType( criticalStationType),
                        AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData.ParseAttainmentRegionType(attainmentRegionType));

                    // The log reports the station of the collection's last entry, read after the
                    // add.
                    Log.Instance.Info($"{alignment.Name}: SE Added at {station:0.000}, {criticalStationType}, {attainmentRegionType}, Station: {critStations.Last().Station}");

                    cAlign.DowngradeOpen();

                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            // The result is read back through GetSuperelevationData, in a new document context
            // opened after this one has ended.
            var critStation = alignment.GetSuperelevationData()
                .First(x => Math.Abs(x.Station - station) < Utilities.TOLERANCE);

            return critStation;
        }
        /// <summary>
        /// Removes the Critical Station from a given Alignment
        /// </summary>
        /// <param name="alignment">The Alignment</param>
        /// <param name="station">station to remove a superelevation critical station from</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Alignment RemoveSuperelevationAtStation(this Alignment alignment, double station)
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;

            double startStation = alignment.StartStation;
            double endStation = alignment.EndStation;
            if (startStation > endStation)
            {
                startStation = alignment.EndStation;
                endStation = alignment.StartStation;
            }

            // Uses the same range test as AddSuperelevationData; an invalid station logs an error
            // and returns the alignment unchanged.
            if (station < startStation && Math.Abs(station - startStation) > Utilities.TOLERANCE || station > endStation && Math.Abs(station - endStation) > Utilities.TOLERANCE)
            {
                Log.Instance.Error($"Station {station} is not valid for the Alignment {alignment.Name}");
                return alignment;
            }

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var bt = docContext.Transaction.GetObject(
                               Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;

                    var btr = docContext.Transaction.GetObject(
                               bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;


                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    cAlign.UpgradeOpen();
                    var critStations = cAlign.SuperelevationCriticalStations;
                    // Removes only the first critical station within Utilities.TOLERANCE, so when
                    // several share a station (AddSuperByGeometry adds three at each end of an
                    // arc), the rest remain. If none is within tolerance, First throws and the
                    // error is logged.
                    critStations.Remove(critStations.ToList().First(x => Math.Abs(x.Station - station) < Utilities.TOLERANCE));

                    Log.Instance.Info($"Removed Superelevation Critical Station at {station}");
                    cAlign.DowngradeOpen();

                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return alignment;
        }

        /// <summary>
        /// Finds the critical station within tolerance of a station. It first searches the wrappers
        /// from GetSuperelevationData, taking the first one at a distance no greater than
        /// tolerance. If none is found, it asks the collection's GetCriticalStationAt directly. The
        /// range check beforehand uses Utilities.TOLERANCE, not tolerance.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData GetSupereleavationDataAtStation(this Alignment alignment, 
            double station, double tolerance = 0.01)
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            double startStation = alignment.StartStation;
            double endStation = alignment.EndStation;
            if (startStation > endStation)
            {
                startStation = alignment.EndStation;
                endStation = alignment.StartStation;
            }

            if (station < startStation && Math.Abs(station - startStation) > Utilities.TOLERANCE || station > endStation && Math.Abs(station - endStation) > Utilities.TOLERANCE)
            {
                Log.Instance.Error($"Station {station} is not valid for the Alignment {alignment.Name}");
                return null;
            }

            AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData sedata;
            sedata = null;
            sedata = alignment.GetSuperelevationData().Find(
                x => Math.Abs(x.Station - station) <= tolerance);
            if (sedata != null)
                return sedata;

            // This error is logged before the direct lookup below, which may still find a station.
            Log.Instance.Error($"Could not find a Critical Station at {station} for the Alignment {alignment.Name}");
            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var bt = docContext.Transaction.GetObject(
                               Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;

                    var btr = docContext.Transaction.GetObject(
                               bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;


                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    cAlign.UpgradeOpen();
                    var critStations = cAlign.SuperelevationCriticalStations;
                    // GetCriticalStationAt gets the same tolerance, and its result is wrapped as
                    // it is.
                    sedata = new AlignmentSuperelevationDataExtensions.AlignmentSuperelevationData(critStations.GetCriticalStationAt(station,tolerance));

                    Log.Instance.Info($"Searched again {sedata}");
                    cAlign.DowngradeOpen();

                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return sedata;

        }

        /// <summary>
        /// Wraps each non-null superelevation curve of the alignment, which is opened for write
        /// during the walk. Nothing here is caught, so failures reach the caller.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static List<AlignmentSuperelevationDataExtensions.AlignmentSuperelevationCurve> GetSuperelevationCurves(this Alignment alignment)
        {

            var data = new List<AlignmentSuperelevationDataExtensions.AlignmentSuperelevationCurve>();
            using (new DocumentContext(Document.Current.AcDocument))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;
                cAlign.UpgradeOpen();
                foreach (var sec in cAlign.SuperelevationCurves)
                {
                    if (sec != null)
                    {
                        var unit = new AlignmentSuperelevationDataExtensions.AlignmentSuperelevationCurve(sec);
                        data.Add(unit);

                    }

                }
                cAlign.DowngradeOpen();
            }

            return data;
        }
        /// <summary>
        /// Adds critical stations based on the alignment's sub-entity types, walking GetSubEntities
        /// in order. Each arc gets three stations at its start and three at its end; a spiral gets
        /// two near one of its ends. Sub-entities whose type names contain neither "arc" nor
        /// "spiral" add nothing. Existing critical stations are not cleared, so calling the method
        /// again adds the same stations again.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(true)]
        public static Alignment AddSuperByGeometry(this Alignment alignment)
        {
            using (new DocumentContext(Document.Current.AcDocument))
            {
                var cAlign = alignment.InternalDBObject as CivilAlignment;
                cAlign.UpgradeOpen();
                var critStations = cAlign.SuperelevationCriticalStations;
                // GetSubEntities opens its own document context while this one is still open.
                var allSubEnts = alignment.GetSubEntities();

                for (int i = 0; i < allSubEnts.Count; i++)
                {
                    var curSubEnt = allSubEnts[i];
                    
                    // Types are matched by case-insensitive substring, and the arc test comes
                    // first.
                    if (curSubEnt.SubEntityType.ToLower().Contains("arc"))
                    {
                        // Full Super
                        critStations.Add(curSubEnt.StartStation, SuperelevationCriticalStationType.EndLevelCrown, SuperelevationAttainmentRegionType.InAlignment);
                        critStations.Add(curSubEnt.StartStation, SuperelevationCriticalStationType.FullSuper, SuperelevationAttainmentRegionType.InAlignment);
                        critStations.Add(curSubEnt.StartStation, SuperelevationCriticalStationType.BeginLevelCrown, SuperelevationAttainmentRegionType.InAlignment);

                        // The three stations at the arc's end use the OutOfAlignment region,
                        // matching the InAlignment group at its start.
                        critStations.Add(curSubEnt.EndStation, SuperelevationCriticalStationType.BeginNormalCrown, SuperelevationAttainmentRegionType.OutOfAlignment);
                        critStations.Add(curSubEnt.EndStation, SuperelevationCriticalStationType.FullSuper, SuperelevationAttainmentRegionType.OutOfAlignment);
                        critStations.Add(curSubEnt.EndStation, SuperelevationCriticalStationType.EndNormalCrown, SuperelevationAttainmentRegionType.OutOfAlignment);

                    }else if (curSubEnt.SubEntityType.ToLower().Contains("spiral"))
                    {


                        // A spiral that follows an arc gets BeginSuper 1.0 before its end and
                        // EndSuper at its end: a spiral from 300 to 380 gives 379 and 380.
                        if (curSubEnt.Before.SubEntityType.ToLower().Contains("arc"))
                        {
                            
                            critStations.Add(curSubEnt.EndStation - 1.0, SuperelevationCriticalStationType.BeginSuper, SuperelevationAttainmentRegionType.OutOfAlignment);
                            critStations.Add(curSubEnt.EndStation, SuperelevationCriticalStationType.EndSuper, SuperelevationAttainmentRegionType.OutOfAlignment);
                        }
                        else
                        {

                            // Any other spiral gets its two stations at its start and 1.0 past it:
                            // a spiral from 100 to 180 gives 100 and 101.
                            critStations.Add(curSubEnt.StartStation, SuperelevationCriticalStationType.BeginNormalCrown, SuperelevationAttainmentRegionType.InAlignment);
                            critStations.Add(curSubEnt.StartStation + 1.0, SuperelevationCriticalStationType.EndNormalCrown, SuperelevationAttainmentRegionType.InAlignment);
                        }


                    }

                }

                cAlign.DowngradeOpen();

            }

            return alignment;
        }

        /// <summary>
        /// Reports an offset alignment's lock mode, lock flags, side, update mode and parent
        /// alignment, with enum values as their names. A non-offset alignment, or one with no
        /// offset info, gets the default values right away, under the same keys as the final
        /// dictionary.
        /// </summary>
        [IsVisibleInDynamoLibraryAttribute(false)]
        [MultiReturn("LockMode","LockToStartStation","LockToEndStation","ParentAlignment","Regions","Side","Transitions", "UpdateMode")]
        public static Dictionary<string,object> OffsetAlignmentInfo(this Alignment alignment)
        {
            string lockMode = "";
            bool lockToEnd = false;
            bool lockToStart = false;
            double nominalOffset = 0.0;
            IList<Autodesk.AutoCAD.DynamoNodes.Object> regions = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            Alignment parentAlignment= null;
            string side = "";
            IList<Autodesk.AutoCAD.DynamoNodes.Object> transitions = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            string updateMode = "";
            using (DocumentContext docContext = new DocumentContext(alignment.InternalDBObject.Database))
            {
                try
                {
                    var cAlign = alignment.InternalDBObject as CivilAlignment;
                    if (!cAlign.IsOffsetAlignment)
                        return new Dictionary<string, object>()
                        {
                            { "LockMode", lockMode },
                            { "LockToStartStation", lockToStart },
                            { "LockToEndStation", lockToEnd },
                            { "ParentAlignment", parentAlignment },
                            { "Regions", regions },
                            { "Side", side },
                            { "Transitions", transitions },
                            { "UpdateMode", updateMode }
                        };

                    var info = cAlign.OffsetAlignmentInfo;
                    if (info == null)
                        return new Dictionary<string, object>()
                        {
                            { "LockMode", lockMode },
                            { "LockToStartStation", lockToStart },
                            { "LockToEndStation", lockToEnd },
                            { "ParentAlignment", parentAlignment },
                            { "Regions", regions },
                            { "Side", side },
                            { "Transitions", transitions },
                            { "UpdateMode", updateMode }
                        };

                    lockMode = info.LockMode.ToString();
                    lockToEnd = info.LockToEndStation;
                    lockToStart = info.LockToStartStation;
                    nominalOffset = info.NominalOffset;
                    var parID = info.ParentAlignmentId;
                    // The parent is resolved by handle through SelectionByQuery only when its id
                    // is not null; otherwise ParentAlignment stays null.
                    if(info.ParentAlignmentId != ObjectId.Null)
                        parentAlignment = SelectionByQuery.GetObjectByObjectHandle(info.ParentAlignmentId.Handle.ToString()) as Alignment;
                    side = info.Side.ToString();
                    updateMode = info.UpdateMode.ToString();
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }

            }

            return new Dictionary<string, object>()
            {
                {"LockMode",lockMode },
                {"LockToStartStation",lockToStart },
                {"LockToEndStation",lockToEnd },
                { "ParentAlignment",parentAlignment },
                { "Regions",regions },
                {"Side",side },
                { "Transitions",transitions },
                {"UpdateMode",updateMode }
            };
        }
    }
}
