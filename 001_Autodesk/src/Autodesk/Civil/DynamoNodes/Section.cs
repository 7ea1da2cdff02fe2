/*
 * Wraps a Civil section for Dynamo nodes, exposing its name and source details and building Dynamo
 * geometry from its section points. It also resolves the object the section was sampled from and
 * lists the sections on a section view's sample line. Lookups open objects read-only inside a
 * document transaction. On an exception, each public method logs it and returns null or the
 * sections gathered so far.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DesignScriptGeometry = Autodesk.DesignScript.Geometry;
using AcadGeometry = Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Consulting;
using DynamoServices;

namespace Autodesk.Civil.DynamoNodes
{
  [RegisterForTrace]
  public class Section : CivilObject
  {
    #region Private Properties

    /// <summary>
    /// Yields null when the wrapped object is not a Civil section, so the properties below would
    /// then throw a NullReferenceException.
    /// </summary>
    internal Autodesk.Civil.DatabaseServices.Section AcSection
    {
      get
      {
        return AcObject as Autodesk.Civil.DatabaseServices.Section;
      }
    }
    #endregion

    #region Public Properties

    public string Name
    {
      get
      { 
        return AcSection.Name;  
      }
    }

    public string SourceName
    {
      get
      {
        return AcSection.SourceName;
      }
    }

    public string SourceType
    {
      get
      {

        // Returns the source type enum value's name as text.
        return AcSection.SourceType.ToString();
      }
    }

    #endregion

    #region Private Constructors

    /// <summary>
    /// The ownership flag goes to the base class; GetSections always passes false, since those
    /// sections belong to the drawing.
    /// </summary>
    internal Section(Autodesk.Civil.DatabaseServices.Section section, bool isDynamoOwned)
      : base(section, isDynamoOwned)
    {
      
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Splits the points into runs and turns each run into one polycurve. The result is null for no
    /// runs, the lone curve for one run, or a list of curves otherwise.
    /// </summary>
    public static object GetGeometry(Section section)
    {
        try
        {
            List<object> curveList = new List<object>();

            Autodesk.Civil.DatabaseServices.SectionPointCollection sectionPoints = section.AcSection.SectionPoints;
            List<DatabaseServices.SectionPoint> list = sectionPoints.Select((DatabaseServices.SectionPoint pt) => pt).ToList();
            List<Point> points = new List<Point>();
            foreach (var pt in list)
            {
                // A point whose SegmentTo is -1 has no outgoing segment: it is the last of the
                // current run (as is the last point), and the run becomes one polycurve.
                points.Add(pt.Location.ToPoint());
                if (pt.SegmentTo == -1 || pt == list[list.Count - 1])
                {
                    if (points.Count != 0)
                    {
                        // A run is closed when its ends lie under 1e-3 apart. For example, (0,0),
                        // (5,0), (5,2), (0,0.0005) gives an end gap of 0.0005, so it becomes a
                        // closed polycurve. Points within 1e-3 of each other are pruned first.
                        if (points.First().DistanceTo(points.Last()) < 1e-3)
                        {
                            curveList.Add(PolyCurve.ByPoints(Point.PruneDuplicates(points, 1e-3), true));
                            points.Clear();
                        }
                        else
                        {
                            curveList.Add(PolyCurve.ByPoints(Point.PruneDuplicates(points, 1e-3), false));
                            points.Clear();
                            
                        }
                    }

                }
            }

            if (curveList.Count == 0)
            {
                return null;
            }
            else if (curveList.Count == 1)
            {
                return curveList.First();
            }
            return curveList;
        }
        catch (Exception e)
        {
            // The exception is only logged, so control falls through to the null return.
            Log.Instance.Exception(e);
        }

            return null;
    }

    /// <summary>
    /// Returns null for a null source id or an unmatched type. TIN surfaces and corridors are found
    /// again by name in the current document; pipe networks are found by their handle string.
    /// </summary>
    public static object GetSourceObject(Section section)
    {
      try
      {
        using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
        {
          if (section.AcSection.SourceId.IsNull)
          {
            return null;
          }
          var acObj = ctx.Transaction.GetObject(section.AcSection.SourceId, OpenMode.ForRead);
          if (acObj != null)
          {
            switch (acObj)
            {
              case DatabaseServices.TinSurface surface:
                return Selection.SurfaceByName(surface.Name, Document.Current);
              case DatabaseServices.Corridor corridor:
                return Selection.CorridorByName(corridor.Name, Document.Current);
                      case DatabaseServices.Network pipeNetwork:
                          return Document.Current.ObjectByHandle(pipeNetwork.Handle.ToString());
                      default:
                          break;
            }
          }
        }
      }
      catch (Exception e)
      {
        Log.Instance.Exception(e);
      }
      return null;
    }

    #endregion

    #region Public Static Constructors (for nodes)

    /// <summary>
    /// A null section view yields an empty list. If a lookup fails partway, the sections wrapped
    /// before the failure are still returned.
    /// </summary>
    public static List<Section> GetSections(SectionView sectionView)
    {
      var sectionList = new List<Section>();

      try
      {
        using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
        {
          if (sectionView != null)
          {
            // The sample line id comes from the section view, and the sections are read from that
            // sample line.
            var sl = ctx.Transaction.GetObject(sectionView.AcSectionView.SampleLineId, OpenMode.ForRead) as DatabaseServices.SampleLine;
            foreach (var sectionId in sl.GetSectionIds())
            {
              var section = ctx.Transaction.GetObject(sectionId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Section;
              sectionList.Add(new Section(section, false));
            }
          }
        }
      }
      catch (Exception e)
      {
        Log.Instance.Exception(e);
      }

      return sectionList;
    }

    #endregion

    public override string ToString()
        {
            // Reads Name, so it throws if the wrapped object is not a section.
            return $"Section(Name={Name})";
        }
    }
}
