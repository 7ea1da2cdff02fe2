/*
 * Wraps a Civil 3D parcel for Dynamo and reads and writes its user-defined properties through the
 * COM interop parcel. The constructor copies area, label location, boundary loops, centroid,
 * number and style name into cached fields, so the getters return values as they were when the
 * wrapper was created. Boundary loops are rebuilt as AutoCAD polylines from line and curve
 * segments, then converted to Dynamo PolyCurves. The three property methods each walk every parcel
 * classification in the drawing database, set it on the site's parcel properties, and compare
 * names without regard to case.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Civil.DatabaseServices;
using DynamoServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
namespace Autodesk.Civil.DynamoNodes.LandDevelopment
{
	[Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
	[Autodesk.DesignScript.Runtime.SupressImportIntoVM]
	internal class ApplyWay
	{
		internal object _way;
		internal ApplyWay(object way)
		{
			this._way = way;
		}
		/// <summary>
		/// Each factory wraps an interop apply-way enum value in a new ApplyWay and returns only
		/// that boxed value, so the wrapper instance is discarded.
		/// </summary>
		internal static object ApplyAll()
		{
			ApplyWay way = new ApplyWay(Autodesk.AECC.Interop.Land.AeccUDPClassificationApplyWay.aeccApplyWayAllLoaded);
			return way._way;
		}
		internal static object ApplyCustom()
		{
			ApplyWay way = new ApplyWay(Autodesk.AECC.Interop.Land.AeccUDPClassificationApplyWay.aeccApplyWayCustom);
			return way._way;
		}
		internal static object ApplyNone()
		{
			ApplyWay way = new ApplyWay(Autodesk.AECC.Interop.Land.AeccUDPClassificationApplyWay.aeccApplyWayNone);
			return way._way;
		}
	}
	[RegisterForTrace]
	public class Parcel : CivilObject
	{
		private int _number;
		/// <summary>
		/// Starts as an empty list, so Geometry returns an empty list rather than null when no loop
		/// can be read.
		/// </summary>
		private List<Autodesk.DesignScript.Geometry.Geometry> _loops = new List<Autodesk.DesignScript.Geometry.Geometry>();
		private Autodesk.DesignScript.Geometry.Point _centroid;
		private Autodesk.DesignScript.Geometry.Point _areaSelectionLabelLocation;
		private string _stylename;
		public int Number
		{
			get
			{
				return this._number;
			}
		}
		public Autodesk.DesignScript.Geometry.Point Centroid
		{
			get
			{
				return this._centroid;
			}
		}
		public Autodesk.DesignScript.Geometry.Point AreaSelectionLabelLocation
		{
			get
			{
				return this._areaSelectionLabelLocation;
			}
		}
		private double _area;
		public double Area
		{
			get
			{
				return this._area;
			}
		}
		public string StyleName
		{
			get
			{
				return this._stylename;
			}
		}
		/// <summary>
		/// Returns the cached list itself, so a caller that changes it changes what later reads of
		/// this property return.
		/// </summary>
		public List<Autodesk.DesignScript.Geometry.Geometry> Geometry
		{
			get
			{
				return this._loops;
			}
		}
		private Autodesk.DesignScript.Geometry.Geometry _baseCurve;
		internal Autodesk.Civil.DatabaseServices.Parcel Internal
		{
			get
			{
				// The as-cast yields null when the underlying object is not a Civil parcel, and
				// the property methods below check for that null.
				return this.AcObject as Autodesk.Civil.DatabaseServices.Parcel;
			}
		}
		internal Parcel(Autodesk.Civil.DatabaseServices.Parcel parcel, bool isDynamoOwned) : base(parcel, isDynamoOwned)
		{
			// Each value is read in its own empty catch, so a failing read leaves only that field
			// at its default (0, null or an empty loop list) and construction still succeeds.
			try
			{
				this._area = parcel.Area;
			}
			catch
			{
			}
			try
			{
				this._areaSelectionLabelLocation = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(parcel.AreaSelectionLabelLocation);
			}
			catch
			{
			}
			try
			{
				Autodesk.AECC.Interop.Land.AeccParcelLoops parcelLoops = (Autodesk.AECC.Interop.Land.AeccParcelLoops)((Autodesk.AECC.Interop.Land.AeccParcel)parcel.AcadObject).ParcelLoops;
				foreach (Autodesk.AECC.Interop.Land.AeccParcelLoop parcelLoop in parcelLoops)
				{
					try
					{
						int segmentCount = parcelLoop.Count;
						// The capacity hint equals the segment count; the loop adds one vertex per
						// segment plus a closing vertex, e.g. 4 segments give 5 vertices.
						Autodesk.AutoCAD.DatabaseServices.Polyline polyline = new Autodesk.AutoCAD.DatabaseServices.Polyline(segmentCount);
						int vertexIndex = 0;
						foreach (Autodesk.AECC.Interop.Land.AeccParcelSegmentElement segmentElement in parcelLoop)
						{
							try
							{
								// Each segment adds a vertex at its start point; a curve carries
								// its bulge onto that vertex so the polyline arcs toward the next
								// vertex, and a line uses bulge 0.
								if (segmentElement is Autodesk.AECC.Interop.Land.AeccParcelSegmentLine)
								{
									Autodesk.AECC.Interop.Land.AeccParcelSegmentLine segmentLine = segmentElement as Autodesk.AECC.Interop.Land.AeccParcelSegmentLine;
									polyline.AddVertexAt(vertexIndex, new Autodesk.AutoCAD.Geometry.Point2d(segmentLine.StartX, segmentLine.StartY), 0.0, 1.0, 1.0);
								}
								else if (segmentElement is Autodesk.AECC.Interop.Land.AeccParcelSegmentCurve)
								{
									Autodesk.AECC.Interop.Land.AeccParcelSegmentCurve segmentCurve = segmentElement as Autodesk.AECC.Interop.Land.AeccParcelSegmentCurve;
									polyline.AddVertexAt(vertexIndex, new Autodesk.AutoCAD.Geometry.Point2d(segmentCurve.StartX, segmentCurve.StartY), segmentCurve.Bulge, 1.0, 1.0);
								}
								// The index only advances when the vertex was added, so if any
								// segment throws, vertexIndex never reaches Count and no closing
								// vertex is added for that loop.
								vertexIndex++;
							}
							catch (Exception exception)
							{
								Log.Instance.Exception(exception, null);
							}
							// After the last segment, its end point is appended as the closing
							// vertex; with 3 segments this fires when vertexIndex becomes 3 and
							// writes vertex index 3.
							if (vertexIndex == parcelLoop.Count)
							{
								if (!(segmentElement is Autodesk.AECC.Interop.Land.AeccParcelSegmentLine))
								{
									if (!(segmentElement is Autodesk.AECC.Interop.Land.AeccParcelSegmentCurve))
									{
										// A final segment that is neither line nor curve adds no
										// closing vertex.
										continue;
									}
									Autodesk.AECC.Interop.Land.AeccParcelSegmentCurve lastCurve = segmentElement as Autodesk.AECC.Interop.Land.AeccParcelSegmentCurve;
									polyline.AddVertexAt(vertexIndex, new Autodesk.AutoCAD.Geometry.Point2d(lastCurve.EndX, lastCurve.EndY), lastCurve.Bulge, 1.0, 1.0);
								}
								else
								{
									Autodesk.AECC.Interop.Land.AeccParcelSegmentLine lastLine = segmentElement as Autodesk.AECC.Interop.Land.AeccParcelSegmentLine;
									polyline.AddVertexAt(vertexIndex, new Autodesk.AutoCAD.Geometry.Point2d(lastLine.EndX, lastLine.EndY), 0.0, 1.0, 1.0);
								}
							}
						}
						if (polyline != null)
						{
							this._loops.Add(Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPolyCurve(polyline));
						}
					}
					catch (Exception exception)
					{
						// A failing loop is logged and skipped, so the remaining loops are still
						// converted; if ParcelLoops itself cannot be read, the silent catch leaves
						// _loops empty.
						Log.Instance.Exception(exception, null);
						continue;
					}
				}
			}
			catch
			{
			}
			try
			{
				this._centroid = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(parcel.Centroid);
			}
			catch
			{
			}
			try
			{
				this._number = parcel.Number;
			}
			catch
			{
			}
			try
			{
				this._stylename = parcel.StyleName;
			}
			catch
			{
			}
		}
		/// <summary>
		/// Returns a wrapper with isDynamoOwned set to false when the given object's database
		/// object is a Civil parcel, and null for any other object type.
		/// </summary>
		public static Parcel ByObject(CivilObject obj)
		{
			if (obj.InternalDBObject is Autodesk.Civil.DatabaseServices.Parcel)
			{
				return new Parcel(obj.InternalDBObject as Autodesk.Civil.DatabaseServices.Parcel, false);
			}
			return null;
		}
		public Dictionary<string, object> GetUserDefinedProperties()
		{
			// Fixed keys Name, Number, Area and Perimeter are added first, then one key per
			// user-defined property, built as classification name and property name joined by an
			// underscore, e.g. "Soil" and "Type" give "Soil_Type".
			Dictionary<string, object> result = new Dictionary<string, object>();
			if (this.Internal == null)
			{
				Log.Instance.Add(string.Format("ERROR: {0}", "Parcel is null"));
				// A missing parcel returns null, not an empty dictionary.
				return null;
			}
			// These three lookups sit outside any try block, so a failed cast or read here
			// propagates to the caller.
			Autodesk.AECC.Interop.Land.AeccParcel acadObject = this.Internal.AcadObject as Autodesk.AECC.Interop.Land.AeccParcel;
			Autodesk.AECC.Interop.Land.AeccDatabase database = acadObject.Database as Autodesk.AECC.Interop.Land.AeccDatabase;
			Autodesk.AECC.Interop.Land.AeccParcelsProperties properties = ((Autodesk.AECC.Interop.Land.AeccSite)acadObject.Parent).Parcels.Properties;
			try
			{
				result.Add("Name", acadObject.Name);
			}
			catch
			{
			}
			try
			{
				result.Add("Number", acadObject.Number);
			}
			catch
			{
			}
			try
			{
				result.Add("Area", acadObject.Statistics.Area);
			}
			catch
			{
			}
			try
			{
				result.Add("Perimeter", acadObject.Statistics.Perimeter);
			}
			catch
			{
			}
			try
			{
				for (int i = 0; i < database.ParcelUserDefinedPropertyClassifications.Count; i++)
				{
					try
					{
						Autodesk.AECC.Interop.Land.AeccUserDefinedPropertyClassification classificationItem = database.ParcelUserDefinedPropertyClassifications.Item(i);
						// Sets each classification on the site's parcel properties with the
						// all-loaded apply way before its properties are read; when the loop ends,
						// the last classification in the collection is the one left set.
						properties.SetUserDefinedPropertyClassification(Autodesk.AECC.Interop.Land.AeccUDPClassificationApplyWay.aeccApplyWayAllLoaded, classificationItem);
						Autodesk.AECC.Interop.Land.AeccUserDefinedProperties userDefinedProperties = classificationItem.UserDefinedProperties;
						for (int j = 0; j < userDefinedProperties.Count; j++)
						{
							try
							{
								Autodesk.AECC.Interop.Land.AeccUserDefinedProperty propertyItem = userDefinedProperties.Item(j);
								// Dictionary.Add throws on a repeated key; that throw is logged
								// and the first value stays.
								result.Add(string.Join("_", new string[] { propertyItem.Classification.Name, propertyItem.Name }), acadObject.GetUserDefinedPropertyValue(propertyItem.Name));
							}
							catch (Exception exception)
							{
								Log.Instance.Exception(exception, null);
							}
						}
					}
					catch (Exception exception)
					{
						Log.Instance.Exception(exception, null);
					}
				}
			}
			catch (Exception exception)
			{
				Log.Instance.Exception(exception, null);
			}
			return result;
		}
		public object GetUserDefinedPropertyValueByName(string classification, string property)
		{
			if (this.Internal == null)
			{
				Log.Instance.Add(string.Format("ERROR: {0}", "Parcel is null"));
				return null;
			}
			Autodesk.AECC.Interop.Land.AeccParcel acadObject = this.Internal.AcadObject as Autodesk.AECC.Interop.Land.AeccParcel;
			Autodesk.AECC.Interop.Land.AeccDatabase database = acadObject.Database as Autodesk.AECC.Interop.Land.AeccDatabase;
			Autodesk.AECC.Interop.Land.AeccParcelsProperties properties = ((Autodesk.AECC.Interop.Land.AeccSite)acadObject.Parent).Parcels.Properties;
			try
			{
				for (int i = 0; i < database.ParcelUserDefinedPropertyClassifications.Count; i++)
				{
					try
					{
						Autodesk.AECC.Interop.Land.AeccUserDefinedPropertyClassification classificationItem = database.ParcelUserDefinedPropertyClassifications.Item(i);
						properties.SetUserDefinedPropertyClassification(Autodesk.AECC.Interop.Land.AeccUDPClassificationApplyWay.aeccApplyWayAllLoaded, classificationItem);
						Autodesk.AECC.Interop.Land.AeccUserDefinedProperties userDefinedProperties = classificationItem.UserDefinedProperties;
						for (int j = 0; j < userDefinedProperties.Count; j++)
						{
							try
							{
								Autodesk.AECC.Interop.Land.AeccUserDefinedProperty propertyItem = userDefinedProperties.Item(j);
								// Both names are compared after ToLower, so "SOIL"/"type" matches
								// "Soil"/"Type"; a null argument throws inside the inner try and
								// is logged for every property, leaving the result null.
								if (propertyItem.Classification.Name.ToLower() == classification.ToLower() && propertyItem.Name.ToLower() == property.ToLower())
								{
									// Returns the first match found; a null result can mean no
									// match, an error, or a stored null value.
									return acadObject.GetUserDefinedPropertyValue(propertyItem.Name);
								}
							}
							catch (Exception exception)
							{
								Log.Instance.Exception(exception, null);
							}
						}
					}
					catch (Exception exception)
					{
						Log.Instance.Exception(exception, null);
					}
				}
			}
			catch (Exception exception)
			{
				Log.Instance.Exception(exception, null);
			}
			// Reached when no classification and property pair matched or every lookup failed.
			return null;
		}
		public Parcel SetUserDefinedPropertyValueByName(string classification, string property, object value)
		{
			if (this.Internal == null)
			{
				Log.Instance.Add(string.Format("ERROR: {0}", "Parcel is null"));
				return null;
			}
			Autodesk.AECC.Interop.Land.AeccParcel acadObject = this.Internal.AcadObject as Autodesk.AECC.Interop.Land.AeccParcel;
			Autodesk.AECC.Interop.Land.AeccDatabase database = acadObject.Database as Autodesk.AECC.Interop.Land.AeccDatabase;
			Autodesk.AECC.Interop.Land.AeccParcelsProperties properties = ((Autodesk.AECC.Interop.Land.AeccSite)acadObject.Parent).Parcels.Properties;
			try
			{
				for (int i = 0; i < database.ParcelUserDefinedPropertyClassifications.Count; i++)
				{
					try
					{
						Autodesk.AECC.Interop.Land.AeccUserDefinedPropertyClassification classificationItem = database.ParcelUserDefinedPropertyClassifications.Item(i);
						properties.SetUserDefinedPropertyClassification(Autodesk.AECC.Interop.Land.AeccUDPClassificationApplyWay.aeccApplyWayAllLoaded, classificationItem);
						Autodesk.AECC.Interop.Land.AeccUserDefinedProperties userDefinedProperties = classificationItem.UserDefinedProperties;
						for (int j = 0; j < userDefinedProperties.Count; j++)
						{
							try
							{
								Autodesk.AECC.Interop.Land.AeccUserDefinedProperty propertyItem = userDefinedProperties.Item(j);
								// Uses the same case-insensitive match as the getter, and writes
								// the value under the property's own stored name, not the caller's
								// spelling.
								if (propertyItem.Classification.Name.ToLower() == classification.ToLower() && propertyItem.Name.ToLower() == property.ToLower())
								{
									// Only the first matching property is written; if this write
									// throws, the exception is logged and the search moves on to
									// later properties.
									acadObject.SetUserDefinedPropertyValue(propertyItem.Name, value);
									return this;
								}
							}
							catch (Exception exception)
							{
								Log.Instance.Exception(exception, null);
							}
						}
					}
					catch (Exception exception)
					{
						Log.Instance.Exception(exception, null);
					}
				}
			}
			catch (Exception exception)
			{
				Log.Instance.Exception(exception, null);
			}
			// Returns this whether or not a property matched, so the caller cannot tell from the
			// result whether a value was written.
			return this;
		}
		public override string ToString()
		{
			// Produces text such as "Parcel(Name=Lot 1)" from the base object's Name.
			return string.Format("Parcel(Name={0})", base.Name);
		}
	}
	/// <summary>
	/// Has no members other than its empty parameterless constructor.
	/// </summary>
	internal class ParcelSegment
	{
		public ParcelSegment()
		{
		}
	}
}
