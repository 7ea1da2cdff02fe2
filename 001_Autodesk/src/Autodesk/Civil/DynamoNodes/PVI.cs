/*
 * Wraps a Civil 3D ProfilePVI for Dynamo. A few of its values are copied into read-only fields
 * when the wrapper is built, and every other property is reached through reflection. GetParameters
 * builds a name-to-value map of the wrapped object's readable public properties whose getters are
 * not virtual. GetParameterByName looks one name up in a freshly built map.
 * SetParameterValueByName writes one property and returns a new wrapper. The existing instance's
 * cached fields are never refreshed, so callers must use the returned wrapper to see changed
 * values.
 */
using Autodesk.Civil.DatabaseServices;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Autodesk.Civil.DynamoNodes
{
    [IsVisibleInDynamoLibrary(true)]
    public class PVI
    {
        private double _elevation;
        public double Elevation { get => _elevation; }
        private double _gradein;
        public double GradeIn { get => _gradein; }
        private double _gradeout;
        public double GradeOut { get => _gradeout; }
        private double _headlightSightDistance;
        public double HeadlightSightDistance { get => _headlightSightDistance; }
        private double _passingSightDistance;
        public double PassingSightDistance { get => _passingSightDistance; }
        private string _pviType;
        public string PVIType { get => _pviType; }
        private double _station;
        public double Station { get => _station; }
        private double _stoppingSightDistance;
        public double StoppingSightDistance { get => _stoppingSightDistance; }
        private ProfilePVI _internal;
        internal ProfilePVI Internal { get => _internal; }

        /// <summary>
        /// Each property is read in its own try block, so one failing read leaves only that field
        /// at its default (0 or null) while the rest still fill in.
        /// </summary>
        internal PVI(ProfilePVI pvi)
        {
            _internal = pvi;
            try { _elevation = pvi.Elevation; } catch { }
            try { _gradein = pvi.GradeIn; } catch { }
            try { _gradeout = pvi.GradeOut; } catch { }
            try { _headlightSightDistance = pvi.HeadlightSightDistance; } catch { }
            try { _passingSightDistance = pvi.PassingSightDistance; } catch { }
            try { _pviType = pvi.PVIType.ToString(); } catch { }
            try { _station = pvi.Station; } catch { }
            try { _stoppingSightDistance = pvi.StoppingSightDistance; } catch { }
        }

        [IsVisibleInDynamoLibrary(false)]
        public Dictionary<string, object> GetParameters()
        {
            var result = new Dictionary<string, object>();
            ProfilePVI pvi = _internal;
            // Properties come from the runtime type, so a derived type's own public properties are
            // included as well.
            Type pviType = pvi.GetType();
            PropertyInfo[] properties = pviType.GetProperties();
            foreach (PropertyInfo property in properties)
            {
                try
                {
                    // Names containing "Unmanaged" and virtual getters are skipped. A property
                    // that throws while being examined or read is logged and left out, so the map
                    // can hold fewer entries than the type has properties.
                    if (property.Name.Contains("Unmanaged"))
                        continue;
                    if (pviType.GetProperty(property.Name).GetMethod.IsVirtual)
                        continue;
                    if (pviType.GetProperty(property.Name).CanRead)
                        result.Add(property.Name, pviType.GetProperty(property.Name).GetValue(pvi));
                }
                catch (Exception e)
                {
                    Autodesk.Consulting.Log.Instance.Exception(e, null);
                }
            }
            return result;
        }

        [IsVisibleInDynamoLibrary(false)]
        public object GetParameterByName(string name)
        {
            // The whole map is rebuilt by reflection on every call. An unknown name returns null,
            // which cannot be told apart from a property whose value is null.
            var result = GetParameters();
            if (result.ContainsKey(name))
                return result[name];
            else
                return null;
        }

        [IsVisibleInDynamoLibrary(false)]
        public PVI SetParameterValueByName(string name, object val)
        {
            ProfilePVI pvi = _internal;
            Type pviType = pvi.GetType();
            PropertyInfo[] properties = pviType.GetProperties();
            // Only the first property with a matching name is tried. A name containing "Unmanaged"
            // or a virtual setter means nothing is written. A missing setter or a failed write is
            // logged rather than thrown.
            foreach (PropertyInfo prop in properties)
                if (prop.Name == name)
                {
                    try
                    {
                        if (prop.Name.Contains("Unmanaged"))
                            break;
                        if (pviType.GetProperty(prop.Name).SetMethod.IsVirtual)
                            break;
                        if (pviType.GetProperty(prop.Name).CanWrite)
                            pviType.GetProperty(prop.Name).SetValue(Internal, val);
                    }
                    catch (Exception e)
                    {
                        Autodesk.Consulting.Log.Instance.Exception(e, null);
                        break;
                    }
                    break;
                }
            // A new wrapper is always returned, even when nothing was set, and its cached
            // fields are read afresh from the wrapped PVI.
            return new PVI(_internal);
        }

        public override string ToString()
        {
            // Numbers are formatted to three decimals, so a station of 1234.5 prints as 1234.500.
            // If reading PVIType failed in the constructor, it is null and prints as empty text.
            return string.Format("PVI(Station={0:0.000}, Elevation={1:0.000}, Type={2}, GradeIn={3:0.000}, Gradeout={4:0.000})", Station, Elevation, PVIType, GradeIn, GradeOut);
        }
    }
}
