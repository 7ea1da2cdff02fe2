// The drawing file's plot data (see Drawing.cs for the rest): "plotStyles" names the drawing's
// named plot styles; "layouts" holds its paper-space layouts, each with its name and viewports.
// A viewport: "number", "center" [x, y] on the sheet, "width", "height", the model's "viewCenter"
// [x, y] and "viewHeight" shown in it (its scale is height / viewHeight), "target" [x, y, z],
// "direction" [x, y, z] (from the target towards the viewer, [0, 0, 1] when not given), "twist" in
// degrees, and "clip" [[x, y], ...], the closed polyline on the sheet that clips it, or {"center": [x, y], "radius": r},
// the circle that clips it. Each layout
// gets its own paper-space block, named as the host names them (*Paper_Space, *Paper_Space0, ...).
using System;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Newtonsoft.Json.Linq;

namespace Host
{
    internal static class DrawingPlot
    {
        public static void Load(JObject file, Database db)
        {
            foreach (string style in file["plotStyles"]?.Values<string>() ?? Enumerable.Empty<string>())
                db.Add(new PlaceHolder { Name = style }, db.PlotStyleNameDictionaryId.Object);
            int number = 0;
            foreach (JObject l in file["layouts"] ?? new JArray())
            {
                var block = new BlockTableRecord { Name = "*Paper_Space" + (number == 0 ? "" : (number - 1).ToString()) };
                number++;
                db.Add(block, db.BlockTableId.Object);
                db.Add(new Layout { LayoutName = (string)l["name"], BlockTableRecordId = block.ObjectId }, db.LayoutDictionaryId.Object);
                foreach (JObject v in l["viewports"] ?? new JArray())
                {
                    var viewport = new Viewport
                    {
                        Number = (int)v["number"], CenterPoint = Drawing.P(v["center"]), Width = (double)v["width"], Height = (double)v["height"],
                        ViewCenter = new Point2d((double)v["viewCenter"][0], (double)v["viewCenter"][1]), ViewHeight = (double)v["viewHeight"],
                        ViewTarget = v["target"] == null ? Point3d.Origin : Drawing.P(v["target"]), ViewDirection = v["direction"] == null ? Vector3d.ZAxis : Drawing.P(v["direction"]).GetAsVector(),
                        TwistAngle = ((double?)v["twist"] ?? 0) * Math.PI / 180
                    };
                    if (v["clip"] is JArray clip)
                    {
                        var polyline = new Polyline { Closed = true };
                        foreach (JArray c in clip)
                            polyline.AddVertexAt(polyline.NumberOfVertices, new Point2d((double)c[0], (double)c[1]), 0, 0, 0);
                        db.Add(polyline, block);
                        viewport.NonRectClipEntityId = polyline.ObjectId;
                        viewport.NonRectClipOn = true;
                    }
                    else if (v["clip"] is JObject circle)
                    {
                        var clipCircle = new Circle(Drawing.P(circle["center"]), Vector3d.ZAxis, (double)circle["radius"]);
                        db.Add(clipCircle, block);
                        viewport.NonRectClipEntityId = clipCircle.ObjectId;
                        viewport.NonRectClipOn = true;
                    }
                    db.Add(viewport, block);
                }
            }
        }
    }
}
