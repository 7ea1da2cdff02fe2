/*
 * Reads the public properties of a Civil object's underlying database object by reflection into a
 * name-to-value dictionary, and looks one value up by name.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Collections.Generic;

using Autodesk.DesignScript.Runtime;
using Autodesk.DesignScript.Geometry;

using Autodesk.AutoCAD.DatabaseServices;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using Autodesk.AutoCAD.DynamoNodes;

using Civil = Autodesk.Civil.DatabaseServices;
using AcGE = Autodesk.AutoCAD.Geometry;
using DsArc = Autodesk.DesignScript.Geometry.Arc;
using Line = Autodesk.DesignScript.Geometry.Line;

namespace Autodesk.Civil.DynamoNodes
{
  [IsVisibleInDynamoLibrary(false)]
  public static class CivilObjectExtensions
  {
    [IsVisibleInDynamoLibrary(false)]
    public static Dictionary<string, object> GetParameters(this CivilObject obj)
    {
      Dictionary<string, object> ret = new Dictionary<string, object>();

      DBObject internalDBObject_ = obj.InternalDBObject;
      Type t = internalDBObject_.GetType();

      // GetProperties returns the public properties of the runtime type, including inherited ones.
      foreach (var p in t.GetProperties())
      {
        try
        {
          if (p.Name.Contains("Unmanaged"))
            continue;

          // GetProperty by name throws if more than one property shares the name; the catch below
          // logs it and moves on.
          var prop = t.GetProperty(p.Name);

          // Properties with virtual getters are left out.
          if (prop.GetMethod.IsVirtual)
            continue;

          if (prop.CanRead)
          {
            // ObjectId-valued properties are left out, so only plain values reach the dictionary.
            if (prop.GetMethod.ReturnType != typeof(ObjectId))
            {
              ret.Add(p.Name, prop.GetValue(internalDBObject_));
            }
          }
        }
        catch (Exception ex)
        {
          // A failing property is logged and skipped, so one bad getter never aborts the rest.
          Autodesk.Consulting.Log.Instance.Exception(ex, null);
        }
      }

      return ret;
    }

    [IsVisibleInDynamoLibrary(false)]
    public static object GetParameterByName(this CivilObject obj, string name)
    {
      // The whole dictionary is rebuilt on every lookup.
      Dictionary<string, object> parameters = obj.GetParameters();

      if (parameters.ContainsKey(name))
      {
        return parameters[name];
      }

      // Null is returned both for an unknown name and for a property whose value is null.
      return null;
    }
  }
}
