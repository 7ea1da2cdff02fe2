/*
 * Walks an eye point along an alignment at a fixed station interval and casts a sight line from
 * each eye point to a target point a set distance ahead. A target is obstructed if any given Civil
 * 3D surface is hit before it. Eye and target elevations come from the profile plus fixed heights.
 * A second pass takes the sampled stations with their profile coordinate systems and cuts the
 * recorded sight lines with each station's ZX plane. It keeps the outermost crossing on each side
 * within minDistance and chains these per side into polylines wherever consecutive stations lie no
 * more than one interval apart. Visible lines, obstructed lines and their eye points, the eye path
 * curve and the chained limitation geometry come back in a dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.DynamoNodes;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using Line = Autodesk.DesignScript.Geometry.Line;
using Autodesk.DesignScript.Runtime;
using Autodesk.Consulting;

namespace Autodesk.Civil.DynamoNodes.VisibilityChecks
{
    [IsVisibleInDynamoLibrary(false)]
    public static class VisibilityChecks
    {
        /// <summary>
        /// The class is hidden from the Dynamo library, but this method is exposed. The MultiReturn
        /// names must match the dictionary keys built at the end of the method, because Dynamo maps
        /// its output ports by those keys.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn(new[] { "VisibleLines", "ObstructedLines", "ObstructedEyePath", "EyePath", "SightLimitationLine" })]
        public static Dictionary<string, object> ByAlignmentProfile(Alignment alignment, Profile profile, List<Surface> surfaces, double start = 0.0, double end = 0.0, double interval = 100.0, double minDistance = 250.0, double eyeHeight = 1.0, double eyeOffset = 0.0, double targetHeight = 0.15, double targetOffset = 0.0, bool straight = false)
        {
            // Profiles are matched by name only, and a mismatch is logged and then thrown, so
            // nothing is computed.
            if (!alignment.Profiles.Select(x => x.Name).ToList().Contains(profile.Name))
            {
                var aggrEx = new Exception("The Profile is not defined in the Alignment");
                Log.Instance.Exception(aggrEx);
                throw aggrEx;
            }

            // Zero counts as invalid as well as negative values. A non-positive minDistance
            // becomes 50 and a non-positive interval becomes 100, with warnings instead of errors.
            if (minDistance <= 0)
            {
                minDistance = 50;
                Log.Instance.Warning("Min Distance cannot be negatvie and it has been overridden to 50");
            }
            if (interval <= 0)
            {
                interval = 100;
                Log.Instance.Warning("Interval cannot be negatvie and it has been overridden to 100");
            }

            // The usable range is where the alignment and the profile overlap: the later start and
            // the earlier end. Example: alignment 0–1000 with profile 100–900 gives 100–900.
            double effectiveAlignmentStart = alignment.StartStation <= profile.StartStation
                ? profile.StartStation
                : alignment.StartStation;
            double effectiveAlignmentEnd = alignment.EndStation >= profile.EndStation
                ? profile.EndStation
                : alignment.EndStation;
            var reversed = false;
            // An end below the start means walking backwards. The interval is made negative so the
            // later `eyeStation += interval` steps down toward the end.
            if (end < start)
            {
                reversed = true;
                interval = -interval;
                Log.Instance.Debug("Stationing is reversed");
            }

            // Going backwards, end is the low bound and start the high bound, so each is clamped
            // against the opposite side of the usable range.
            if (reversed)
            {
                if (end < effectiveAlignmentStart)
                {
                    end = effectiveAlignmentStart;
                    Log.Instance.Warning($"End station overridden: { end}");
                }
                if (start > effectiveAlignmentEnd)
                {
                    start = effectiveAlignmentEnd;
                    Log.Instance.Warning($"Start station overridden: {start}");
                }
            }
            else
            {
                if (start < effectiveAlignmentStart)
                {
                    start = effectiveAlignmentStart;
                    Log.Instance.Warning($"Start station overridden: {start}");
                }
                if (end > effectiveAlignmentEnd)
                {
                    end = effectiveAlignmentEnd;
                    Log.Instance.Warning($"End station overridden: { end}");
                }
                // This also covers the default arguments. With start = end = 0 and a range of
                // 100–900, start is raised to 100, and end, now at or below start, is pushed out
                // to 900, so the whole range is processed.
                if (end <= start)
                {
                    end = effectiveAlignmentEnd;
                    Log.Instance.Warning($"End station overridden: { end}");
                }
            }

            var effectiveStart = start;
            var effectiveEnd = end;

            var eyePath = new List<Point>();
            var obstrEyePath = new List<Point>();

            var visibleLines = new List<Line>();
            var obstrLines = new List<Line>();

            var allLines = new List<Tuple<double, Line>>();
            PolyCurve eyePathCurve = null;

            var outGeometries = new List<Autodesk.DesignScript.Geometry.Geometry>();

            var leftSightLines = new List<Tuple<double, Point>>();
            var rightSightLines = new List<Tuple<double, Point>>();

            // The eye station moves from effectiveStart toward effectiveEnd. Its final value is
            // clamped to equal effectiveEnd exactly, which the loop's exit test relies on.
            double eyeStation = effectiveStart;
            
            // Holds one pair per sampled station: the station and the profile's coordinate system
            // there. The sight limitation pass after the loop consumes these pairs.
            var cSs = new List<Tuple<double,CoordinateSystem>>();

            using (new DocumentContext(Document.Current.AcDocument))
            {

                // The check after the body ends the loop once effectiveEnd, where the step is
                // clamped to land, has been processed.
                while (true)
                {
                    var targetPoints = new List<Point>();
                    var obstructedTargets = new List<Point>();
                    // Any failure in a step is logged and only skips the rest of that step. The
                    // station still advances, so one bad station does not stop the walk.
                    try
                    {
                        // CALCULATE VISIBLE/OBSTRUCTED LINES //
                        var csOnEyePath = alignment.CoordinateSystemByStationOffset(eyeStation, eyeOffset);
                        // This is recorded before any target work, so the station is still listed
                        // for the second pass even if a later part of this step throws.
                        cSs.Add(new Tuple<double, CoordinateSystem>(eyeStation, profile.CoordinateSystemByStation(eyeStation, true)));

                        var eyePathBasePoint = csOnEyePath.Origin;
                        // The circle of radius minDistance around the eye's base point is used
                        // only in straight mode, to find how far along the alignment that radius
                        // reaches.
                        var maxDistCircle = Circle.ByCenterPointRadius(eyePathBasePoint, minDistance);
                        // This variable holds the target station, not a distance. It starts at the
                        // lowest double so the forward straight scan keeps the highest station
                        // found.
                        double effectiveMinDistance = Double.MinValue;
                        var targetPts = new List<Point>();

                        if (reversed)
                        {
                            // Going backwards, the search starts at the highest double and keeps
                            // the lowest station found instead.
                            effectiveMinDistance = Double.MaxValue;
                            // No target is set when fewer than minDistance stations remain before
                            // the end, so those eye points get no sight line. Example: end 100 and
                            // minDistance 250 means only eye stations at 350 or above get a
                            // target.
                            if(eyeStation >= (effectiveEnd + minDistance)) {
                                if (straight)
                                {
                                    // The circle is sampled at 360 evenly spaced parameters and
                                    // each point is projected onto the alignment; the lowest
                                    // station wins. Points that cannot be projected throw and are
                                    // ignored, so a circle with no valid points leaves the
                                    // MaxValue sentinel in place.
                                    for (var i = 0; i < 360; i++)
                                    {
                                        try
                                        {
                                            var pt = maxDistCircle.PointAtParameter(i / 360.0);
                                            var station = alignment.StationOffsetByPoint(pt)["Station"];
                                            if (station < effectiveMinDistance)
                                            {
                                                effectiveMinDistance = station;
                                            }
                                        } catch {}
                                    }
                                }
                                else
                                {
                                    // In curved mode the target is simply minDistance back along
                                    // the alignment's stationing.
                                    effectiveMinDistance = eyeStation - minDistance;
                                }
                                var targetCS = alignment.CoordinateSystemByStationOffset(effectiveMinDistance,targetOffset);
                                // The target sits at targetOffset from the alignment and is raised
                                // by the profile elevation at its station plus targetHeight.
                                targetPts.Add(targetCS.Origin.Translate(0, 0, profile.ElevationByStation(effectiveMinDistance) + targetHeight) as Point);
                                targetCS.Dispose();
                            }
                        }
                        else
                        {
                            // Forward mirror of the reversed case. Example: end 900 and
                            // minDistance 250 means only eye stations up to 650 get a target.
                            if (eyeStation <= (effectiveEnd - minDistance))
                            {
                                if (straight)
                                {
                                    for (var i = 0; i < 360; i++)
                                    {
                                        try
                                        {
                                            var pt = maxDistCircle.PointAtParameter(i / 360.0);
                                            var station = alignment.StationOffsetByPoint(pt)["Station"];
                                            if (station > effectiveMinDistance)
                                            {
                                                effectiveMinDistance = station;
                                            }
                                        }
                                        catch { }
                                    }
                                }
                                else
                                {
                                    effectiveMinDistance = eyeStation + minDistance;
                                }
                                var targetCS = alignment.CoordinateSystemByStationOffset(effectiveMinDistance,targetOffset);
                                targetPts.Add(targetCS.Origin.Translate(0, 0, profile.ElevationByStation(effectiveMinDistance) + targetHeight) as Point);
                                targetCS.Dispose();
                            }
                        }

                        // The eye point is raised by the profile elevation at the eye station plus
                        // eyeHeight. It is added to the eye path whether or not a target exists at
                        // this station.
                        var eyePathP3d = eyePathBasePoint.Translate(0, 0, profile.ElevationByStation(eyeStation) + eyeHeight) as Point;
                        eyePath.Add(eyePathP3d);
                        // The AutoCAD form of the eye point is the ray origin that the Civil 3D
                        // surface intersection call needs.
                        var ep3d = eyePathP3d.ToPoint3d();

                        foreach (Point targetPt in targetPts)
                        {
                            // The vector serves both as the ray direction and, through its length,
                            // as the eye-to-target distance the hit distance is compared with.
                            var path = Vector.ByTwoPoints(eyePathP3d, targetPt);
                            
                            var visible = true;
                            
                            // A target counts as blocked if any surface hit lies nearer to the eye
                            // than the target. Null surfaces are skipped, and any surface whose
                            // intersection throws is treated as clear.
                            foreach (Surface surface in surfaces)
                            {
                                try
                                {
                                    if (surface == null)
                                    {
                                        continue;
                                    }
                                    var civ3dSurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.Surface;
                                    var civSurPoint = civ3dSurface.GetIntersectionPoint(ep3d, path.ToVector3d());

                                    var intersectionDynPt = civSurPoint.ToPoint();
                                    var distance = intersectionDynPt.DistanceTo(eyePathP3d);
                                    // A hit at or beyond the target does not block it. Example:
                                    // target 250 away with a surface hit at 180 means obstructed,
                                    // while a hit at 300 leaves it visible.
                                    if (distance < path.Length)
                                    {
                                        visible = false;
                                        obstructedTargets.Add(targetPt);
                                        break;
                                    }
                                }
                                catch { }
                            }
                            if (!visible)
                            {
                                continue;
                            }
                            targetPoints.Add(targetPt);
                        }

                        foreach (Point targetPoint in targetPoints)
                        {
                            try
                            {
                                // Visible lines also go into allLines, tagged with their eye
                                // station, for the sight limitation pass.
                                var line = Line.ByStartPointEndPoint(eyePathP3d, targetPoint);
                                allLines.Add(new Tuple<double, Line>(eyeStation, line));
                                visibleLines.Add(line);
                            }
                            catch(Exception ex)
                            {
                                Log.Instance.Exception(ex);
                            }
                            
                        }

                        foreach (Point targetPoint in obstructedTargets)
                        {
                            try
                            {
                                // Obstructed lines enter allLines too, so the limitation pass uses
                                // both kinds. The eye point is added once per obstructed line.
                                var line = Line.ByStartPointEndPoint(eyePathP3d, targetPoint);
                                allLines.Add(new Tuple<double, Line>(eyeStation, line));
                                obstrLines.Add(line);
                                obstrEyePath.Add(eyePathP3d);
                            }
                            catch (Exception ex)
                            {
                                Log.Instance.Exception(ex);
                            }
                            
                        }

                        // The per-step coordinate system, base point and circle are disposed here.
                        // If this step threw earlier, these disposals are skipped.
                        csOnEyePath.Dispose();
                        eyePathBasePoint.Dispose();
                        maxDistCircle.Dispose();

                        foreach (Point pt in targetPts)
                        {
                            pt.Dispose();
                        }
                        targetPts.Clear();
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }

                    // Example: start 100, end 350, interval 100 visits 100, 200, 300, then 350
                    // after clamping, then stops.
                    if (eyeStation == effectiveEnd)
                    {
                        break;
                    }
                    eyeStation += interval;
                    if (reversed)
                    {
                        if (eyeStation < effectiveEnd)
                        {
                            eyeStation = effectiveEnd;
                        }
                    }
                    else
                    {
                        if (eyeStation > effectiveEnd)
                        {
                            eyeStation = effectiveEnd;
                        }
                    }
                }

                // PolyCurve.ByPoints needs at least two distinct points. With fewer, EyePath stays
                // null in the result.
                eyePath = Point.PruneDuplicates(eyePath).ToList();
                if (eyePath.Count > 1)
                {
                    eyePathCurve = PolyCurve.ByPoints(eyePath);
                }

                Log.Instance.Info("start sight limitation lines calculation");

                // The interval is made positive again because the second pass compares it with
                // absolute station gaps, while direction carries the walk's sign.
                interval = Math.Abs(interval);
                var direction = reversed ? -1 : 1;
                // Each sampled station is checked against the sight lines gathered so far, to find
                // the outermost crossing on each side within minDistance.
                foreach (var cs in cSs)
                {
                    if (cs.Item2 == null)
                    {
                        continue;
                    }
                    
                    var localCS = cs.Item2;
                    // The inverse transform maps a crossing point into this station's profile
                    // frame, where its X value is the signed offset that decides the side.
                    var localCSInverse = localCS.Inverse();
                    var origin = localCS.Origin;
                    var zxPlane = localCS.ZXPlane;

                    var minPositive = Double.MinValue;
                    var minNegative = Double.MaxValue;
                    Point minPositivePt = null;
                    Point minNegativePt = null;
                    foreach (var line in allLines)
                    {
                        // Only lines whose eye station is at or before this station in the walk
                        // direction are considered.
                        if(reversed && (line.Item1 < cs.Item1))
                        {
                            continue;
                        }
                        if (!reversed && (line.Item1 > cs.Item1))
                        {
                            continue;
                        }
                        var sLine = line.Item2;
                        // Only the first intersection with the station's ZX plane is used. A
                        // result that is not a Point is skipped.
                        if (sLine.DoesIntersect(zxPlane))
                        {
                            var pt = sLine.Intersect(zxPlane).First() as Point;
                            if(pt == null)
                            {
                                continue;
                            }
                            var pStation = alignment.StationOffsetByPoint(pt)["Station"];
                            // Crossings that project more than one interval away along the
                            // alignment are dropped. This keeps lines that cut the plane far from
                            // this station out of the result.
                            if (Math.Abs(pStation - cs.Item1) > interval)
                            {
                                continue;
                            }
                            var v = ((Point)pt.Transform(localCSInverse)).X;
                            // Points within Utilities.TOLERANCE of X = 0 are ignored. Negative X
                            // feeds the left list and positive X the right list.
                            if (v < -Utilities.TOLERANCE)
                            {
                                // The most negative X within minDistance is kept, despite the
                                // variable names. Example: X values of −30 and −80 with
                                // minDistance 250 keep −80, and −300 would be excluded.
                                if (v < minNegative && Math.Abs(v) <= minDistance)
                                {
                                    minNegative = v;
                                    minNegativePt = pt;
                                }
                            }
                            else if (v > Utilities.TOLERANCE)
                            {
                                // The largest positive X within minDistance is kept. Example: 40
                                // and 120 keep 120, and 300 is excluded when minDistance is 250.
                                if (v > minPositive && Math.Abs(v) <= minDistance)
                                {
                                    minPositive = v;
                                    minPositivePt = pt;
                                }
                            }
                        }

                    }

                    var minNegativeRecord = new Tuple<double, Point>(cs.Item1, minNegativePt);
                    var minPositiveRecord = new Tuple<double, Point>(cs.Item1, minPositivePt);

                    // Tuple equality compares both the station and the point, so a record is
                    // skipped only when an equal pair is already in the list.
                    if ((minNegativePt != null) && !leftSightLines.Contains(minNegativeRecord))
                    {
                        leftSightLines.Add(minNegativeRecord);
                    }

                    if ((minPositivePt != null) && !rightSightLines.Contains(minPositiveRecord))
                    {
                        rightSightLines.Add(minPositiveRecord);
                    }

                    origin.Dispose();
                    zxPlane.Dispose();
                    localCS.Dispose();
                    localCSInverse.Dispose();
                }

                Log.Instance.Info("sight limitation lines calculation ended");

                // A single record makes no output. Records are chained while each station advances
                // by at most one interval in the walk direction. A bigger gap closes the chain, as
                // a polycurve for two or more points or as a lone point for one. Example: stations
                // 100, 200, 300, 600 with interval 100 give a curve over 100–300, and 600 starts a
                // new chain.
                if (leftSightLines.Count > 1)
                {
                    var pts = new List<Point>();
                    var currStation = leftSightLines[0].Item1;

                    foreach (Tuple<double, Point> slLine in leftSightLines)
                    {
                        if (direction * (slLine.Item1 - currStation) <= interval)
                        {
                            // On this side, a point already in the current chain is not added
                            // again.
                            if (!pts.Contains(slLine.Item2))
                            {
                                pts.Add(slLine.Item2);
                            }
                            currStation = slLine.Item1;
                        }
                        else
                        {
                            if (pts.Count > 1)
                            {
                                outGeometries.Add(PolyCurve.ByPoints(pts));
                            }
                            else if (pts.Count > 0)
                            {
                                outGeometries.Add(pts[0]);
                            }

                            pts.Clear();
                            pts.Add(slLine.Item2);
                            currStation = slLine.Item1;
                        }
                    }
                    // The final chain is emitted only with two or more points, so a lone trailing
                    // point is dropped.
                    if (pts.Count > 1)
                    {
                        outGeometries.Add(PolyCurve.ByPoints(pts));
                    }

                    foreach (Point pt in pts)
                    {
                        pt?.Dispose();
                    }
                }

                if (rightSightLines.Count > 1)
                {
                    var pts = new List<Point>();
                    var currStation = rightSightLines[0].Item1;

                    foreach (Tuple<double, Point> slLine in rightSightLines)
                    {
                        // Same chaining as the left side, but every record's point is appended,
                        // even one already in the chain.
                        if (direction * (slLine.Item1 - currStation) <= interval)
                        {
                            pts.Add(slLine.Item2);
                            currStation = slLine.Item1;
                        }
                        else
                        {
                            if (pts.Count > 1)
                            {
                                outGeometries.Add(PolyCurve.ByPoints(pts));
                            }
                            else if (pts.Count > 0)
                            {
                                outGeometries.Add(pts[0]);
                            }

                            pts.Clear();
                            pts.Add(slLine.Item2);
                            currStation = slLine.Item1;
                        }
                    }

                    if (pts.Count > 1)
                    {
                        outGeometries.Add(PolyCurve.ByPoints(pts));
                    }

                    foreach (Point pt in pts)
                    {
                        pt?.Dispose();
                    }
                }
            }

            // The keys must match the MultiReturn names on the method. EyePath can be null, and
            // the list entries can be empty.
            var returnDict = new Dictionary<string, object>
            {
                { "VisibleLines", visibleLines},
                { "ObstructedLines", obstrLines },
                { "ObstructedEyePath", obstrEyePath},
                { "EyePath", eyePathCurve },
                { "SightLimitationLine",outGeometries},
            };

            return returnDict;

        }


    }
}
