/*
 * Wraps an AutoCAD database Layout for Dynamo, exposing its name, plot paper margin corner, block
 * and viewports. Each lookup opens a DocumentContext on the current document and reads through its
 * transaction. Layouts and viewports that are found are wrapped with the ownership flag false.
 * Instance members read through AcLayout, which is the base object viewed as a database Layout.
 * GetViewportByPoint tests a point against each viewport, using its extents or its non-rectangular
 * clip boundary.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using DynamoServices;
using System;
using System.Collections.Generic;
using System.Linq;
using ADWF = Autodesk.AutoCAD.DynamoApp.Services;
namespace Autodesk.AutoCAD.DynamoNodes
{
    [RegisterForTrace]
    public class Layout : ObjectBase
    {
        /// <summary>
        /// The "as" cast yields null when the wrapped object is not a database Layout, so every
        /// member that dereferences AcLayout would then throw.
        /// </summary>
        internal Autodesk.AutoCAD.DatabaseServices.Layout AcLayout { get { return AcObject as Autodesk.AutoCAD.DatabaseServices.Layout; } }

        /// <summary>
        /// Cache for the Block property, filled on the first successful read.
        /// </summary>
        internal Autodesk.AutoCAD.DynamoNodes.Block _block = null;

        internal Layout(Autodesk.AutoCAD.DatabaseServices.Layout layout, bool isDynamoOwned) : base(layout, isDynamoOwned) { }

        public Autodesk.AutoCAD.DynamoNodes.Block Block
        {
            get
            {
                try
                {
                    // Once set, the cached block is returned without checking the layout again;
                    // while the lookup keeps failing, every read retries it.
                    if (_block is null)
                    {
                        using (var documentContext = new ADWF.DocumentContext(Document.Current.AcDocument))
                        {
                            var blockTableRecordId = AcLayout.BlockTableRecordId;
                            var blockTableRecord = documentContext.Transaction.GetObject(blockTableRecordId, OpenMode.ForRead) as BlockTableRecord;
                            // The Dynamo block is matched only by the name of the layout's block
                            // table record.
                            _block = Autodesk.AutoCAD.DynamoNodes.Document.Current.BlockByName(blockTableRecord.Name);
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // The exception is logged and swallowed, so the getter returns whatever _block
                    // holds, which is null if nothing was ever resolved.
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
                return _block;
            }
        }

        public string Name
        {
            get
            {
                return AcLayout.LayoutName;
            }
        }

        public Point PlotPaperMarginsMinPoint
        {
            get
            {
                // PlotPaperMargins is two-dimensional, so the point is built from X and Y only and
                // lies at Z = 0.
                return Point.ByCoordinates(AcLayout.PlotPaperMargins.MinPoint.X, AcLayout.PlotPaperMargins.MinPoint.Y);
            }
        }

        public static Layout ByName(string name)
        {
            Layout layout = null;

            using (var documentContext = new ADWF.DocumentContext(Document.Current.AcDocument))
            {
                var layoutDict = documentContext.Transaction.GetObject(documentContext.Database.LayoutDictionaryId, OpenMode.ForRead) as DBDictionary;

                if (layoutDict != null)
                {
                    // String == compares ordinally and is case-sensitive; the loop does not stop
                    // at a match, and the result stays null when no key equals name.
                    foreach (var _layout in layoutDict)
                    {
                        if (_layout.Key == name)
                        {
                            var acLayout = (Autodesk.AutoCAD.DatabaseServices.Layout)documentContext.Transaction.GetObject(_layout.Value, OpenMode.ForRead);
                            if (acLayout != null)
                            {
                                layout = new Layout(acLayout, false);
                            }
                        }
                    }
                }
            }
            return layout;
        }

        public static Layout ByObject(Object obj)
        {
            Layout layout = null;

            using (var documentContext = new ADWF.DocumentContext(Document.Current.AcDocument))
            {
                var layoutDict = documentContext.Transaction.GetObject(documentContext.Database.LayoutDictionaryId, OpenMode.ForRead) as DBDictionary;

                if (layoutDict != null)
                {
                    // The dictionary is only checked to exist; obj is opened directly by its
                    // InternalObjectId rather than searched for among the dictionary entries.
                    var acLayout = (Autodesk.AutoCAD.DatabaseServices.Layout)documentContext.Transaction.GetObject(obj.InternalObjectId, OpenMode.ForRead);
                    if (acLayout != null)
                    {
                        layout = new Layout(acLayout, false);
                    }
                }
            }
            return layout;
        }

        public Layout SetName(string name)
        {
            // Upgrading to write, renaming and downgrading happen while the context is alive; the
            // regen runs only after the context has been disposed. The method returns this so
            // calls can be chained.
            using (var documentContext = new ADWF.DocumentContext(Document.Current.AcDocument))
            {
                this.AcLayout.UpgradeOpen();
                this.AcLayout.LayoutName = name;
                this.AcLayout.DowngradeOpen();
            }
            Document.Current.AcDocument.Editor.Regen();
            return this;
        }

        public static List<Viewport> GetViewports(Layout layout)
        {
            var viewports = new List<Viewport>();

            using (var documentContext = new ADWF.DocumentContext(Document.Current.AcDocument))
            {
                foreach (var id in layout.AcLayout.GetViewports())
                {
                    var viewport = (Autodesk.AutoCAD.DatabaseServices.Viewport)documentContext.Transaction.GetObject((ObjectId)id, OpenMode.ForRead);
                    // Viewport Number 1 is the paper-space view of the layout itself, so only the
                    // floating viewports placed on the layout are returned.
                    if (viewport.Number != 1)
                    {
                        var viewport1 = new Viewport(viewport, false);
                        viewports.Add(viewport1);
                    }
                }
            }

            return viewports;
        }

        public static Viewport GetViewportByPoint(Layout layout, Point point)
        {
            // The result stays null when no viewport contains the point; when several do, each
            // later match overwrites the earlier one, so the last in GetViewports order wins.
            Viewport viewportToReturn = null;

            using (var documentContext = new ADWF.DocumentContext(Document.Current.AcDocument))
            {
                foreach (var id in layout.AcLayout.GetViewports())
                {
                    var viewport = (Autodesk.AutoCAD.DatabaseServices.Viewport)documentContext.Transaction.GetObject((ObjectId)id, OpenMode.ForRead);
                    // The layout's own paper-space viewport, numbered 1, is skipped here as in
                    // GetViewports.
                    if (viewport.Number != 1)
                    {
                        if (viewport.NonRectClipOn)
                        {
                            var pointBBX = new List<Point>();
                            var polyline = documentContext.Transaction.GetObject(viewport.NonRectClipEntityId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Polyline;
                            // Each vertex becomes a point, and the boundary is built closed from
                            // them with PolyCurve.ByPoints; any other clip entity gives the
                            // viewport's Boundary.
                            for (int i = 0; polyline != null && i < polyline.NumberOfVertices; i++)
                            {
                                var vertices = polyline.GetPoint2dAt(i);
                                pointBBX.Add(Point.ByCoordinates(vertices.X, vertices.Y));
                            }

                            var boundary = polyline == null ? new Viewport(viewport, false).Boundary : PolyCurve.ByPoints(pointBBX, true);
                            // A ray is cast from the point through the boundary's start point and
                            // one unit beyond it, and its crossings are counted. A point inside a
                            // convex boundary hits only the start point, giving one crossing. A
                            // point outside enters the shape first, giving two.
                            var line = Autodesk.DesignScript.Geometry.Line.ByStartPointEndPoint(point, boundary.StartPoint);
                            var dwLine = line.ExtendEnd(1);
                            var x = boundary.Intersect(dwLine);

                            boundary.Dispose();
                            line.Dispose();
                            dwLine.Dispose();

                            // Even-odd rule: an odd number of crossings means the point is inside
                            // the clip boundary.
                            if (x.Length % 2 != 0)
                            {
                                viewportToReturn = new Viewport(viewport, false);
                            }
                        }
                        else
                        {
                            // Rectangular viewports are tested against their axis-aligned extents,
                            // edges included, and Z is ignored.
                            var box = viewport.GeometricExtents;
                            if (point.X >= box.MinPoint.X && point.X <= box.MaxPoint.X && point.Y >= box.MinPoint.Y && point.Y <= box.MaxPoint.Y)
                            {
                                viewportToReturn = new Viewport(viewport, false);
                            }
                        }
                    }
                }
            }

            return viewportToReturn;
        }

        public override string ToString()
        {
            // A layout named Layout1 gives "Layout(Name=Layout1)".
            return string.Format("Layout(Name={0})",this.Name);
        }
    }
}
