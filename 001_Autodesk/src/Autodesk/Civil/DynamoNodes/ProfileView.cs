/*
 * Wraps a Civil 3D profile view as a Dynamo node object. It reads the view's name, alignment and
 * station range, collects the profile views held in a block, creates new views at an insertion
 * point, and edits the start and end stations. Database work runs inside a DocumentContext on the
 * current document, and the transactions that open objects come from that context. Wrappers built
 * by the creation methods are marked Dynamo-owned, while those collected from a block are not.
 * Failures during creation and station edits are logged rather than thrown, so callers get back
 * null or the same wrapper.
 */
using System.Collections.Generic;
using System.Linq;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;

using Autodesk.AutoCAD.DynamoApp;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using Autodesk.DesignScript.Runtime;
using DynamoServices;

using AcDynDocument = Autodesk.AutoCAD.DynamoNodes.Document;

namespace Autodesk.Civil.DynamoNodes
{
    [RegisterForTrace]
    public class ProfileView : CivilObject
    {
        /// <summary>
        /// The cast uses as, so if the wrapped object is not a profile view this is null and every
        /// property below throws on access.
        /// </summary>
        internal DatabaseServices.ProfileView AcProfileView => AcObject as DatabaseServices.ProfileView;
        public string Name => AcProfileView.Name;
        /// <summary>
        /// The alignment is looked up by its stored name in the current document on every read; no
        /// reference to it is held.
        /// </summary>
        public Alignment Alignment => Selection.AlignmentByName(AcProfileView.AlignmentName, AcDynDocument.Current);
        public double StartStation => AcProfileView.StationStart;
        public double EndStation => AcProfileView.StationEnd;

        /// <summary>
        /// The flag is true from the creation methods and false for views collected from a block.
        /// </summary>
        internal ProfileView(DatabaseServices.ProfileView profileview, bool isDynamoOwned) : base(profileview, isDynamoOwned)
        {
        }

        public static List<ProfileView> GetProfileViews(Block Block)
        {
            // A null block yields null, while a block with no profile views yields an empty list.
            if (Block == null) return null;
            List<ProfileView> NodeProfileViews = new List<ProfileView>();
            using (new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                foreach (Object obj in Block.Objects)
                {
                    // Only entries whose underlying database object is a profile view are wrapped;
                    // all other entries are skipped.
                    if (obj.InternalDBObject is DatabaseServices.ProfileView)
                    {
                        NodeProfileViews.Add(new ProfileView((DatabaseServices.ProfileView)obj.InternalDBObject, false));
                    }
                }
            }
            return NodeProfileViews;
        }

        //Get Bounding Box for Profile View by 4 Corners
        public Rectangle Extents()
        {
            // Only X and Y of the extents are used and Z is set to 0. The corners go min,
            // top-left, max, bottom-right around the box, so extents (10,20)-(110,70) give a 100
            // by 50 rectangle with corners (10,20), (10,70), (110,70), (110,20).
            Extents3d bounds = AcProfileView.GeometricExtents;
            Point CornerMin = Point.ByCoordinates(bounds.MinPoint.X, bounds.MinPoint.Y, 0);
            Point CornerTL = Point.ByCoordinates(bounds.MinPoint.X, bounds.MaxPoint.Y, 0);
            Point CornerMax = Point.ByCoordinates(bounds.MaxPoint.X, bounds.MaxPoint.Y, 0);
            Point CornerBR = Point.ByCoordinates(bounds.MaxPoint.X, bounds.MinPoint.Y, 0);
            Rectangle ProfileExtents = Autodesk.DesignScript.Geometry.Rectangle.ByCornerPoints(CornerMin, CornerTL, CornerMax, CornerBR);
            // The corner points are needed only to build the rectangle, so they are disposed once
            // it exists.
            CornerMin.Dispose();
            CornerTL.Dispose();
            CornerMax.Dispose();
            CornerBR.Dispose();
            return ProfileExtents;
        }

        [MultiReturn("Station", "Elevation")]
        public Dictionary<string, object> FindStationAndElevationAtXY(double X, double Y)
        {
            // Both values start as NaN, so any output the lookup does not set comes back as NaN.
            double station = double.NaN;
            double elevation = double.NaN;
            using (new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                AcProfileView.FindStationAndElevationAtXY(X, Y, ref station, ref elevation);
                return new Dictionary<string, object>
                {
                    {"Station", station },
                    {"Elevation", elevation }
                };
            }
        }

        /// <summary>
        /// Creates the view with the two-argument overload and opens it for read. It upgrades the
        /// open only long enough to rename it, and only when the name has non-whitespace content;
        /// otherwise the created name is kept.
        /// </summary>
        private static ProfileView ByAlignmentPoint(Alignment alignment, Point insertPoint, string profileViewName = "")
        {
            DatabaseServices.ProfileView pv = null;
            using (DocumentContext dc = new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                ObjectId pvObjectId = Autodesk.Civil.DatabaseServices.ProfileView.Create(alignment.InternalObjectId, insertPoint.ToPoint3d());
                pv = dc.Transaction.GetObject(pvObjectId, OpenMode.ForRead) as DatabaseServices.ProfileView;
                if (!string.IsNullOrEmpty(profileViewName) && !string.IsNullOrWhiteSpace(profileViewName))
                {
                    pv.UpgradeOpen();
                    pv.Name = profileViewName;
                    pv.DowngradeOpen();
                }
            }
            return new ProfileView(pv, true);
        }

        /// <summary>
        /// An empty or whitespace band set or style falls back to the document's profile view
        /// defaults. A named band set or style is looked up and added under that name when the
        /// lookup fails. The requested name may be changed to avoid a clash with a name already in
        /// use.
        /// </summary>
        public static ProfileView ByAlignmentPointName(Alignment alignment, Point insertPoint, string profileViewName, string bandSet = "", string style = "")
        {
            DatabaseServices.ProfileView pv = null;
            using (DocumentContext dc = new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                ObjectId pvBandStyleId = ObjectId.Null;
                ObjectId pvStyleId = ObjectId.Null;
                CivilDocument civilDoc = CivilApplication.ActiveDocument;

                //Profile View Band Style
                if (string.IsNullOrEmpty(bandSet) || string.IsNullOrWhiteSpace(bandSet))
                    pvBandStyleId = civilDoc.Settings.GetSettings<Autodesk.Civil.Settings.SettingsProfileView>().Styles.ProfileViewBandStyleId.Value;
                else
                {
                    // A lookup that throws is treated as a missing entry, which is then added
                    // under the given name.
                    try { pvBandStyleId = civilDoc.Styles.ProfileViewBandSetStyles[bandSet]; }
                    catch { pvBandStyleId = civilDoc.Styles.ProfileViewBandSetStyles.Add(bandSet); }
                }

                //Profile View Style
                if (string.IsNullOrEmpty(style) || string.IsNullOrWhiteSpace(style))
                    pvStyleId = civilDoc.Settings.GetSettings<Autodesk.Civil.Settings.SettingsProfileView>().Styles.ProfileViewStyleId.Value;
                else
                {
                    try { pvStyleId = civilDoc.Styles.ProfileViewStyles[style]; }
                    catch { pvStyleId = civilDoc.Styles.ProfileViewStyles.Add(style); }
                }

                //Check Name for Duplication
                var bt = (BlockTable)dc.Transaction.GetObject(dc.Database.BlockTableId, OpenMode.ForRead);
                var modelSpace = (BlockTableRecord)dc.Transaction.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead);
                // This counts every profile view in model space whose name starts with the
                // requested name. Because the match is a prefix match, requesting "PV" also counts
                // views named "PV 2" or "PV - (1)".
                var OccurenceCount = modelSpace.Cast<ObjectId>().Select(id => dc.Transaction.GetObject(id, OpenMode.ForRead)).Where(x => x is DatabaseServices.ProfileView && ((DatabaseServices.ProfileView)x).Name.StartsWith(profileViewName)).Count();
                // Any existing " - (n)" suffix is stripped before the count is appended. With "PV"
                // and "PV - (1)" already present, a request for "PV" gives a count of 2, so the
                // view is named "PV - (2)".
                if (OccurenceCount > 0) { Log.Instance.Warning($"Profile View Name '{profileViewName}' already in use"); profileViewName = profileViewName.Split(new string[] { " - (" }, System.StringSplitOptions.None)[0] + string.Format(" - ({0})", OccurenceCount); Log.Instance.Warning($"New Profile View Name: {profileViewName}"); }

                //Create Profile View
                try
                {
                    // A failed creation is only logged, and null is returned below.
                    ObjectId pvObjectId = Autodesk.Civil.DatabaseServices.ProfileView.Create(alignment.InternalObjectId, insertPoint.ToPoint3d(), profileViewName, pvBandStyleId, pvStyleId);
                    pv = dc.Transaction.GetObject(pvObjectId, OpenMode.ForWrite) as DatabaseServices.ProfileView;
                }
                catch (System.Exception e)
                {
                    Log.Instance.Exception(e);
                }                
            }
            // The result is null when creation threw or when the created object did not open as a
            // profile view.
            if (pv == null) return null;
            ProfileView ProfileView = new ProfileView(pv, true);
            return ProfileView;
        }

        /// <summary>
        /// The same wrapper is returned so that calls can be chained. If the assignment throws, the
        /// exception is logged and the wrapper is still returned.
        /// </summary>
        public ProfileView SetStartStation(double startStation)
        {
            using (new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                try
                {
                    AcProfileView.StationStart = startStation;
                }
                catch (System.Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return this;
        }
        /// <summary>
        /// Works like SetStartStation but on the end station, with the same logging and chaining.
        /// </summary>
        public ProfileView SetEndStation(double endStation)
        {
            using (new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                try
                {
                    AcProfileView.StationEnd = endStation;
                }
                catch (System.Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return this;
        }

        public override string ToString()
        {
            // Each call resolves the alignment by name again to get its name.
            return $"ProfileView(Name={Name}, Alignment={this.Alignment.Name})";
        }
    }
}
