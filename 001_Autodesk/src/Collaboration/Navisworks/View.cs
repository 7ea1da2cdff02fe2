/*
 * Turns Civil 3D section views, planes and named camera points into Navisworks saved-view records
 * and groups them into folders. Every view factory goes through one constructor, which builds the
 * serializable view with a fresh guid, a perspective camera at the position turned toward the
 * target, and a disabled default clipping set. Each factory then tags the ViewType and, where it
 * clips, switches clipping on with planes or a box. Viewfolder keeps wrapper objects and their
 * serializable counterparts in two parallel lists, replaces entries that share a name, and
 * rebuilds the inner folder's Items from the serializable list after each append.
 */
using System;
using System.Collections.Generic;
using Autodesk.Civil.DynamoNodes;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using Collaboration.Navisworks.Xsd;
using Rectangle = Autodesk.DesignScript.Geometry.Rectangle;

namespace Collaboration.Navisworks
{
    public class View
    {
        /// <summary>
        /// This is the record handed to the exchange. Name and Guid below copy its values once, at
        /// construction, and are not written back if changed later.
        /// </summary>
        internal view Internalview { get; set; }

        /// <summary>
        /// The constructor leaves this at its default; each factory sets it, and Exchange.ByViews
        /// reads it to choose a folder.
        /// </summary>
        internal ViewType ViewType { get; set; }

        public Point Position { get; set; }

        public Point Target { get; set; }

        public string Guid { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// The rotation comes from Utils.ViewpointToQuaternion(position, target). Only the camera
        /// position and that rotation go into the serializable view; the target point itself is
        /// kept only in Target.
        /// </summary>
        private View(string name, Point position, Point target)
        {
            Internalview = new view
            {
                name = name,
                guid = System.Guid.NewGuid().ToString(),
                viewpoint = SetViewpoint(position, Utils.ViewpointToQuaternion(position, target)),
                clipplaneset = SetDefaultCPS()
            };

            Name = Internalview.name;
            Guid = Internalview.guid;
            Position = position;
            Target = target;
        }

        /// <summary>
        /// Plain camera view with no clipping, since the default clipping set stays disabled.
        /// </summary>
        public static View ByNamePositionAndTarget(string name, Point position, Point target)
        {
            return new View(name, position, target) {ViewType = ViewType.PositionTarget};
        }

        /// <summary>
        /// Looks along the alignment's Y axis at the section's station. One plane cuts at the
        /// station, and a second, facing the other way depth further on, is added only when
        /// depth is non-zero.
        /// </summary>
        public static View BySectionView(
            SectionView sectionView,
            double depth = 0,
            double cameraOffsetZ = 0,
            double cameraOffsetX = 10,
            bool cameraFromAlignment = true
        )
        {
            // Takes the alignment's local frame at this station with offset 0. Its normalized Y
            // axis is both the viewing direction and the normal of the clip planes.
            var station = sectionView.Station();

            using (var coordinateSystem = sectionView.Alignment().CoordinateSystemByStationOffset(station, 0))
            {
                var yaxis = coordinateSystem.YAxis.Normalized();

                using (var origin = coordinateSystem.Origin)
                using (var sectionViewCenter = sectionView.Extents().Center())
                {
                    // The default camera height is the middle of the section view's elevation
                    // range; for example, ElevationMin 80 and ElevationMax 120 give 100.
                    var height = (sectionView.AcSectionView.ElevationMax + sectionView.AcSectionView.ElevationMin) / 2;
                    if (cameraFromAlignment)
                    {
                        // Where no profile on the alignment covers the station, the middle height
                        // stays.
                        height = GetProfileByStation(sectionView, station)?.ElevationByStation(station) ?? height;
                    }

                    // The camera sits over the station origin in plan at the chosen height, and
                    // the target is one unit along the local Y axis, raised by height.
                    var position = Point.ByCoordinates(origin.X, origin.Y, height);
                    var target = Point.ByCartesianCoordinates(coordinateSystem, 0, 1, 0).Translate(0, 0, height) as Point;
                    // The camera is pulled cameraOffsetX back against Y, and both the camera and
                    // the target are raised by cameraOffsetZ. With the defaults, the camera ends
                    // up 10 units behind the station at the same height.
                    var view = new View(sectionView.Name, position.Translate(yaxis.Reverse(), cameraOffsetX).Translate(Vector.ZAxis(), cameraOffsetZ) as Point, target.Translate(Vector.ZAxis(), cameraOffsetZ) as Point) {ViewType = ViewType.SectionViewPlane};

                    // The first plane passes through the unshifted camera position with normal Y,
                    // and its distance is the dot product of the two. For example, normal (0,1,0)
                    // and position (5,20,3) give 20.
                    var clipplane0 = new clipplane
                    {
                        stateSpecified = true,
                        state = clipPlaneStateType.enabled,
                        distanceSpecified = true,
                        distance = 0.0f,
                        alignmentSpecified = true,
                        alignment = alignmentType.custom,
                        plane = new plane
                        {
                            distanceSpecified = true,
                            distance = (float) (position.X * yaxis.X + position.Y * yaxis.Y + position.Z * yaxis.Z),
                            vec3f = new vec3f
                            {
                                xSpecified = true,
                                ySpecified = true,
                                zSpecified = true,
                                x = (float) yaxis.X,
                                y = (float) yaxis.Y,
                                z = (float) yaxis.Z
                            }
                        }
                    };

                    // The second plane passes depth ahead along Y with a reversed normal, so the
                    // two planes enclose a slab depth thick.
                    var translatedPosition = position.Translate(yaxis, depth) as Point;
                    // Continuing that example with depth 2, translatedPosition is (5,22,3) and the
                    // reversed normal (0,-1,0) gives a distance of -22.
                    var yaxisReverse = yaxis.Reverse();
                    var clipplane1 = new clipplane
                    {
                        stateSpecified = true,
                        state = clipPlaneStateType.enabled,
                        distanceSpecified = true,
                        distance = 0.0f,
                        alignmentSpecified = true,
                        alignment = alignmentType.custom,
                        plane = new plane
                        {
                            distanceSpecified = true,
                            distance = (float) (translatedPosition.X * yaxisReverse.X + translatedPosition.Y * yaxisReverse.Y +
                                                translatedPosition.Z * yaxisReverse.Z),
                            vec3f = new vec3f
                            {
                                xSpecified = true,
                                ySpecified = true,
                                zSpecified = true,
                                x = (float) yaxisReverse.X,
                                y = (float) yaxisReverse.Y,
                                z = (float) yaxisReverse.Z
                            }
                        }
                    };

                    // Clipping is switched on in both branches. With depth 0 only the station
                    // plane is written, and clipplane1 is built but not used.
                    view.Internalview.clipplaneset.enabled = "1";
                    if (depth != 0)
                    {
                        view.Internalview.clipplaneset.clipplanes = new[]
                        {
                            clipplane0, clipplane1
                        };
                    }
                    else
                    {
                        view.Internalview.clipplaneset.clipplanes = new[] {clipplane0};
                    }

                    // Only intermediate geometry is disposed here. The points passed to the view
                    // come from separate Translate calls and remain held in Position and Target.
                    position.Dispose();
                    target.Dispose();
                    translatedPosition.Dispose();
                    yaxis.Dispose();
                    yaxisReverse.Dispose();

                    return view;
                }
            }
        }

        /// <summary>
        /// Box-clipped variant; it returns null when depth is zero or negative. The box covers the
        /// section view's extents in plan, centred on the station origin, and reaches from the
        /// camera height to depth above it. It carries the camera's rotation.
        /// </summary>
        public static View BySectionViewWithBox(
            SectionView sectionView,
            double depth = 1,
            double cameraOffsetZ = 0,
            double cameraOffsetX = 10,
            bool cameraFromAlignment = true
        )
        {
            if (depth <= 0)
            {
                return null;
            }

            var station = sectionView.Station();
            Point position;
            Point target;
            Point maxYawed;
            Point minYawed;
            Vector yaxis;

            using (var coordinateSystem = sectionView.Alignment().CoordinateSystemByStationOffset(station, 0))
            {
                yaxis = coordinateSystem.YAxis.Normalized();
                using (var origin = coordinateSystem.Origin)
                using (var sectionViewCenter = sectionView.Extents().Center())
                {
                    var height = (sectionView.AcSectionView.ElevationMax + sectionView.AcSectionView.ElevationMin) / 2;
                    if (cameraFromAlignment)
                    {
                        height = GetProfileByStation(sectionView, station)?.ElevationByStation(station) ?? height;
                    }

                    position = Point.ByCoordinates(origin.X, origin.Y, height);
                    target = Point.ByCartesianCoordinates(coordinateSystem, 0, 1, 0).Translate(0, 0, height) as Point;
                }

                // The extents' Height becomes the box's Y size and Width its X size, with both
                // centred on zero before the transform.
                using (var extents = sectionView.Extents())
                {
                    var length = extents.Height;
                    var width = extents.Width;
                    // The target system has the station origin and world X and Y axes, so
                    // transforming from Identity shifts each corner by the origin without turning
                    // it. For example, width 40, length 20, camera height 100, depth 5 and origin
                    // (1000,2000,0) give max (1020,2010,105) and min (980,1990,100).
                    using (var yawed = CoordinateSystem.ByOriginVectors(coordinateSystem.Origin, Vector.XAxis(), Vector.YAxis()))
                    using (var max = Point.ByCoordinates(width / 2, length / 2, position.Z + depth))
                    using (var min = Point.ByCoordinates(-width / 2, -length / 2, position.Z))
                    {
                        maxYawed = max.Transform(CoordinateSystem.Identity(), yawed) as Point;
                        minYawed = min.Transform(CoordinateSystem.Identity(), yawed) as Point;
                    }
                }
            }

            var view = new View(sectionView.Name, position.Translate(yaxis.Reverse(), cameraOffsetX).Translate(Vector.ZAxis(), cameraOffsetZ) as Point, target.Translate(Vector.ZAxis(), cameraOffsetZ) as Point) {ViewType = ViewType.SectionViewBox};
            // Box mode replaces the default planes mode, and the clipplanes array stays empty.
            view.Internalview.clipplaneset.mode = clipPlaneModeType.box;
            view.Internalview.clipplaneset.enabled = "1";

            // The box rotation uses the unshifted camera line, from position to target before the
            // offsets are applied.
            var viewpointQuaternion = Utils.ViewpointToQuaternion(position, target);

            view.Internalview.clipplaneset.boxrotation.rotation.quaternion.a = viewpointQuaternion.X;
            view.Internalview.clipplaneset.boxrotation.rotation.quaternion.b = viewpointQuaternion.Y;
            view.Internalview.clipplaneset.boxrotation.rotation.quaternion.c = viewpointQuaternion.Z;
            view.Internalview.clipplaneset.boxrotation.rotation.quaternion.d = viewpointQuaternion.W;

            // SetDefaultCPS assigns one box object to both range and box, so these writes change
            // range as well.
            view.Internalview.clipplaneset.box.box3f.max.pos3f.x = (float) maxYawed.X;
            view.Internalview.clipplaneset.box.box3f.max.pos3f.y = (float) maxYawed.Y;
            view.Internalview.clipplaneset.box.box3f.max.pos3f.z = (float) maxYawed.Z;

            view.Internalview.clipplaneset.box.box3f.min.pos3f.x = (float) minYawed.X;
            view.Internalview.clipplaneset.box.box3f.min.pos3f.y = (float) minYawed.Y;
            view.Internalview.clipplaneset.box.box3f.min.pos3f.z = (float) minYawed.Z;

            position.Dispose();
            target.Dispose();
            yaxis.Dispose();

            return view;
        }

        /// <summary>
        /// The camera looks along the plane normal: the target is one unit ahead of the plane
        /// origin, and the camera is cameraOffsetX behind it, both raised by cameraOffsetZ.
        /// </summary>
        public static View ByNameAndPlane(
            string name,
            Plane plane,
            double cameraOffsetZ = 0,
            double cameraOffsetX = 10
        )
        {
            var origin = plane.Origin;
            var normal = plane.Normal;
            var target = origin.Translate(normal, 1) as Point;
            var view = new View(name, origin.Translate(normal.Reverse(), cameraOffsetX).Translate(Vector.ZAxis(), cameraOffsetZ) as Point, target.Translate(Vector.ZAxis(), cameraOffsetZ) as Point) {ViewType = ViewType.Plane};

            // The single clip plane passes through the plane origin with the plane's own normal.
            // Its distance is normal·origin; for example, origin (0,0,5) with normal (0,0,1) gives
            // 5.
            var clipplane = new clipplane
            {
                stateSpecified = true,
                state = clipPlaneStateType.enabled,
                distanceSpecified = true,
                distance = 0.0f,
                alignmentSpecified = true,
                alignment = alignmentType.custom,
                plane = new plane
                {
                    distanceSpecified = true,
                    distance = (float) (origin.X * normal.X + origin.Y * normal.Y + origin.Z * normal.Z),
                    vec3f = new vec3f
                    {
                        xSpecified = true,
                        ySpecified = true,
                        zSpecified = true,
                        x = (float) normal.X,
                        y = (float) normal.Y,
                        z = (float) normal.Z
                    }
                }
            };

            view.Internalview.clipplaneset.enabled = "1";
            view.Internalview.clipplaneset.clipplanes = new[] {clipplane};

            return view;
        }

        /// <summary>
        /// Returns the first profile, in the alignment's list order, whose station range contains
        /// the station with both ends included. It returns null when none does, and the callers
        /// then keep the middle-height fallback.
        /// </summary>
        private static Profile GetProfileByStation(SectionView sectionView, double station)
        {
            var alignment = sectionView.Alignment();
            var profiles = alignment.Profiles as List<Profile>;
            Profile profile = null;
            foreach (var p in profiles)
            {
                if (p.StartStation <= station && p.EndStation >= station)
                {
                    profile = p;
                    break;
                }
            }

            return profile;
        }

        /// <summary>
        /// Builds the clipping set every view starts with: disabled, planes mode and no planes. Its
        /// box has min (1,1,1) above max (0,0,0) and an identity rotation, with d, the W part,
        /// equal to 1.
        /// </summary>
        private clipplaneset SetDefaultCPS()
        {
            var box = new box3fType
            {
                box3f = new box3f
                {
                    min = new position3fType {pos3f = new pos3f {xSpecified = true, ySpecified = true, zSpecified = true, x = 1f, y = 1, z = 1}},
                    max = new position3fType
                    {
                        pos3f = new pos3f {xSpecified = true, ySpecified = true, zSpecified = true, x = 0f, y = 0f, z = 0f}
                    }
                }
            };

            var rotation = new rotation3fType
            {
                rotation = new rotation
                {
                    quaternion = new rotationQuaternion {aSpecified = true, bSpecified = true, cSpecified = true, dSpecified = true, a = 0, b = 0f, c = 0, d = 1f}
                }
            };
            // range and box point to the same box3fType instance. Each call builds a new one, so
            // views do not share it.
            var cps = new clipplaneset
            {
                enabled = "0",
                mode = clipPlaneModeType.planes,
                modeSpecified = true,
                clipplanes = new clipplane[0],
                range = box,
                box = box,
                boxrotation = rotation,
                current = "0",
                linked = "0"
            };

            return cps;
        }

        /// <summary>
        /// Builds the serializable camera: perspective projection, near 1, far 10, aspect and
        /// height 1, shaded rendering, and +Z as the up vector. The quaternion's X, Y, Z and W go
        /// to a, b, c and d.
        /// </summary>
        private viewpoint SetViewpoint(Point position, System.Numerics.Quaternion quaternion)
        {
            // Each value has a matching Specified flag set to true, because XmlSerializer writes
            // an optional value-type field only when its Specified flag is true.
            var viewpointposition = new position3fType {pos3f = new pos3f {xSpecified = true, ySpecified = true, zSpecified = true, x = (float) position.X, y = (float) position.Y, z = (float) position.Z}};

            var vector = new rotation
            {
                quaternion = new rotationQuaternion {aSpecified = true, bSpecified = true, cSpecified = true, dSpecified = true, a = quaternion.X, b = quaternion.Y, c = quaternion.Z, d = quaternion.W}
            };

            var camera = new camera
            {
                projectionSpecified = true,
                heightSpecified = true,
                nearSpecified = true,
                farSpecified = true,
                aspectSpecified = true,
                projection = projectionType.persp,
                near = 1.0f,
                far = 10.0f,
                aspect = 1.0f,
                height = 1.0f,
                position = viewpointposition,
                rotation = vector
            };

            var up = new vector3fType {vec3f = new vec3f {xSpecified = true, ySpecified = true, zSpecified = true, x = 0, y = 0f, z = 1f}};
            var viewpoint = new viewpoint {render = renderType.shaded, renderSpecified = true, camera = camera, up = up};

            return viewpoint;
        }
    }
    /// <summary>
    /// Wraps a serializable viewfolder; views and nested folders are added through AddItems, which
    /// keeps both item lists in step.
    /// </summary>
    [SupressImportIntoVM]
    public class Viewfolder
    {
        internal viewfolder Internalviewfolder { get; set; }

        public string Guid { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Holds the serializable counterpart of each ListItems entry in the same order, and both
        /// lists must always change together.
        /// </summary>
        [SupressImportIntoVM]
        public List<object> ListInternalItems { get; set; }

        public List<object> ListItems { get; set; }

        internal Viewfolder()
        {
        }

        /// <summary>
        /// A new folder gets a fresh guid and empty item lists, and its inner Items starts as an
        /// empty array.
        /// </summary>
        private Viewfolder(string name)
        {
            var folder = new viewfolder();

            folder.guid = System.Guid.NewGuid().ToString();
            folder.name = name;

            folder.Items = new object[] { };
            Internalviewfolder = folder;

            Name = Internalviewfolder.name;
            Guid = Internalviewfolder.guid;
            ListItems = new List<object>();
            ListInternalItems = new List<object>();
        }

        public static Viewfolder ByName(string name)
        {
            return new Viewfolder(name);
        }

        /// <summary>
        /// Adds the items one at a time; if one throws, it is logged and skipped, and the rest are
        /// still added. The folder is changed in place and also returned.
        /// </summary>
        public static Viewfolder AddItems(Viewfolder viewfolder, List<object> items)
        {
            foreach (var item in items)
            {
                try
                {
                    AddItem(viewfolder, item);
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return viewfolder;
        }

        /// <summary>
        /// Names decide replacement. Any View or Viewfolder already in the folder with the new
        /// item's name is removed first, whatever the new item's type, and the item is then
        /// appended unless its guid is still present. Adding the same view again therefore moves it
        /// to the end.
        /// </summary>
        private static Viewfolder AddItem(Viewfolder viewfolder, object item)
        {
            var guid = string.Empty;
            var name = string.Empty;

            switch (item)
            {
                case Viewfolder f:
                    guid = f.Guid;
                    name = f.Name;
                    break;
                case View v:
                    guid = v.Guid;
                    name = v.Name;
                    break;
            }

            // Collects the guids of the current entries for the duplicate check at the end; the
            // names of views and folders are gathered separately below.
            var oldItems = new List<string>();
            foreach (var i in viewfolder.ListItems)
            {
                switch (i)
                {
                    case Viewfolder f:
                        oldItems.Add(f.Guid);
                        break;
                    case View v:
                        oldItems.Add(v.Guid);
                        break;
                }
            }

            var oldViews = new List<string>();
            var oldFolders = new List<string>();
            foreach (var i in viewfolder.ListItems)
            {
                switch (i)
                {
                    case View v:
                        oldViews.Add(v.Name);
                        break;
                    case Viewfolder f:
                        oldFolders.Add(f.Name);
                        break;
                }
            }
            // If several views share the name, the loop ends on the last of them, and only that
            // one is removed.
            View oldView = null;
            if (oldViews.Contains(name))
            {
                foreach (var i in viewfolder.ListItems)
                {
                    switch (i)
                    {
                        case View v:
                            if (v.Name == name)
                            {
                                oldView = v;
                            }

                            break;
                    }
                }
            }

            // Removing by reference from both lists keeps them aligned. Dropping the guid from
            // oldItems lets a view that is added again pass the duplicate check.
            if (oldView != null)
            {
                viewfolder.ListInternalItems.Remove(oldView.Internalview);
                viewfolder.ListItems.Remove(oldView);
                oldItems.Remove(oldView.Guid);
            }

            Viewfolder oldViewFolder = null;
            if (oldFolders.Contains(name))
            {
                foreach (var i in viewfolder.ListItems)
                {
                    switch (i)
                    {
                        case Viewfolder f:
                            if (f.Name == name)
                            {
                                oldViewFolder = f;
                            }

                            break;
                    }
                }
            }

            if (oldViewFolder != null)
            {
                viewfolder.ListInternalItems.Remove(oldViewFolder.Internalviewfolder);
                viewfolder.ListItems.Remove(oldViewFolder);
                oldItems.Remove(oldViewFolder.Guid);
            }
            // Appending puts the item last in both lists, and the inner folder's Items array is
            // then rebuilt from ListInternalItems.
            if (!oldItems.Contains(guid))
            {
                viewfolder.ListItems.Add(item);
                switch (item)
                {
                    case Viewfolder f:
                        viewfolder.ListInternalItems.Add(f.Internalviewfolder);
                        break;
                    case View v:
                        viewfolder.ListInternalItems.Add(v.Internalview);
                        break;
                }

                viewfolder.Internalviewfolder.Items = viewfolder.ListInternalItems.ToArray();
            }
            return viewfolder;
        }
    }
}
