using System;
using Autodesk.AutoCAD.DynamoNodes.Temp;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.DynamoApp.Services;
using ADB = Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using DynamoServices;
using Vector = Autodesk.DesignScript.Geometry.Vector;

namespace Autodesk.AutoCAD.DynamoNodes
{
	/// <summary>
	/// Multileader wrapper
	/// </summary>
	[RegisterForTrace]
	[IsVisibleInDynamoLibrary(true)]
	public class MLeader : Object
	{
        
		#region Public Members

		/// <summary>
		/// MText
		/// </summary>
		public AutoCAD.DynamoNodes.Temp.MText MText { get { return DynamoNodes.Temp.MText.ByObject(InternalMakeObject(this.Internal.MText)); } }

		#endregion

        #region Private Members

        /// <summary>
        /// Internal reference to Autodesk.AutoCAD.DatabaseServices.MLeader
        /// </summary>
        internal DatabaseServices.MLeader Internal { get { return AcObject as DatabaseServices.MLeader; } }
        #endregion

        #region Constructor

        /// <summary>
        /// Private constructor
        /// </summary>
        /// <param name="mleader">Internal mleader object</param>
        /// <param name="isDynamoOwned">Allow Dynamo to dispose of the internal object</param>
        internal MLeader(DatabaseServices.MLeader mleader, bool isDynamoOwned) : base(mleader, isDynamoOwned)
        {
        }

		#endregion

		#region Public Constructors
        /// <summary>
        /// ByObject
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static MLeader ByObject(Object obj)
        {
            // Only an MLeader yields a wrapper, and any other object gives null. The wrapper is
            // not Dynamo-owned, so disposing it leaves the drawing object in place.
            return obj.InternalDBObject is ADB.MLeader ? new MLeader(obj.InternalDBObject as ADB.MLeader, false) : null;
        }

		/// <summary>
		/// Creates an AutoCAD leader with just MText
		/// </summary>
		/// <param name="obj"></param>
		/// <param name="mtext">AutoCAD.DynamoNodes.Temp.Mtext created when the MText node was used on the construct of an leader</param>
		/// <param name="block">The block where the leader should be added</param>
		/// <returns></returns>
		public static MLeader ByObjectMText(Object obj, AutoCAD.DynamoNodes.Temp.MText mtext,
			[DefaultArgument("null")]Block block)
		{
			// With no target block given, the leader goes into model space of the current
			// document.
			if(block == null) block = Document.Current.ModelSpace;
			return CommonConstruct < MLeader, ADB.MLeader >(mtext.Layer, block,
				createAcObject: ctx => { return new ADB.MLeader(); },
				setAcObjectProperties: (ctx, mleader, existing) =>
				{
					AutoCADUtility.EnsureLayer(ctx, obj.Layer.GetLayer());

					// Set Database defaults
					mleader.SetDatabaseDefaults();

					// This assures the use of MText in the AddLeaderLine function
					mleader.ContentType = ADB.ContentType.MTextContent; // 2

						// The MText comes from an existing MText node and the creation of an MTextthat was sent to the AutoCAD document
						mleader.MText = mtext.Internal;

						// Get the Dynamo-measured Centroid (BB) and convert to AutoCAD Point3d
						var dynamoBB = obj.Extents;
						// The arrow tip is the centre of the object's bounding box, which need not
						// lie on the object itself, for example on an arc or a ring-shaped curve.
						var autocadCentroid = GeometryConversion.DynamoToAutoCAD.ToPoint3d(dynamoBB.BoundingBoxCenterPoint());

						// A simple Mleader that stars on top of the selected object and ends on the center of the defined MText 
						mleader.AddLeaderLine(autocadCentroid);

						return true;
				});
		}

		/// <summary>
		/// Creates an AutoCAD leader with a Block
		/// </summary>
		/// <param name="obj"></param>
		/// <param name="label">The block that contains the attributes that should be set</param>
		/// <param name="tag">The selected attribute that will be set</param>
		/// <param name="text">The new text that the attribute will hold</param>
		/// <param name="displacement">The point where the block attributes and leader will end</param>
		/// <param name="layer">The layer where the leader will be added in AutoCAD</param>
		/// <param name="block">The block where the leader should be added</param>
		/// <returns></returns>
		public static MLeader ByObjectBlock(Object obj, Block label, string tag, string text,
			Vector displacement,
			[DefaultArgument("\"0\"")]string layer,
			[DefaultArgument("null")]Block block
			)
		{
			if (block == null) block = Document.Current.ModelSpace;
			return CommonConstruct<MLeader, ADB.MLeader>(layer, block,
				createAcObject: ctx => { return new ADB.MLeader(); },
				setAcObjectProperties: (ctx, mleader, existing) =>
				  {
					  try
					  {
						  AutoCADUtility.EnsureLayer(ctx, layer.GetLayer());

						  // Set Database defaults
						  mleader.SetDatabaseDefaults();

						  // Set that this is a block content
						  mleader.ContentType = ContentType.BlockContent; // 1

						  // ObjectId.Null means the label block has no drawing object. The method
						  // then logs and returns false before any leader line is added.
						  ObjectId blkRecId = label.GetObjectId();
						  if(blkRecId == ObjectId.Null)
						  {
							  Log.Instance.Error($"The block '{label}' is not valid");
							  return false;
						  }

						  // for AddLeaderLine (param ptAttachment)
						  
						  // Get the Dynamo-measured Centroid (BB) and convert to AutoCAD Point3d
						  var dynamoBB = obj.Extents;
						  var autocadCentroid = GeometryConversion.DynamoToAutoCAD.ToPoint3d(dynamoBB.BoundingBoxCenterPoint());

						  // The block sits at centroid plus displacement. For example, centroid
						  // (5,5,0) plus displacement (10,10,0) puts the block at (15,15,0).
						  var autocadDisplacement = GeometryConversion.DynamoToAutoCAD.ToVector3d(displacement);
						  var autocadPt = autocadCentroid + autocadDisplacement;

						  // The new position of the leader is added to the original position to give a final position
						  var autocadPoint = DesignScript.Geometry.CoordinateSystem.ByOrigin(GeometryConversion.AutoCADToDynamo.ToPoint(autocadPt));

						  // Set the Base Block that this annotation will be based on.
						  mleader.BlockContentId = label.GetObjectId();

						  // Adds a leader line that starts at the centroid of the object
						  mleader.AddLeaderLine(autocadCentroid);

						  // Set the position, where the block will be located, from displacement
						  mleader.BlockPosition = autocadPt;
						  // Sets block mode
						  mleader.BlockConnectionType = BlockConnectionType.ConnectExtents; // Default

						  // If the id is not a BlockTableRecord, the cast gives null and no
						  // attributes are written.
						  var blkRec = blkRecId.GetObject(OpenMode.ForRead) as BlockTableRecord;

						  // Gets matrix from the base block insertion point to our new position.
						  var blockPos = mleader.BlockPosition.GetAsVector();
						  // This is a pure translation to the block position, with no rotation or
						  // scale. An attribute defined at (0,1,0) with the block at (15,15,0)
						  // lands at (15,16,0).
						  var matrix = Matrix3d.Displacement(blockPos);

						  //Loop over all the attributes in the defined block
						  if (blkRec != null)
						  {
							  foreach (ObjectId entId in blkRec)
							  {
								  // Get Attribute Definition
								  var attDef = entId.GetObject(OpenMode.ForRead) as AttributeDefinition;
								  // Non-attribute entities are skipped, and so are constant
								  // attributes, which carry no per-reference value.
								  if (attDef == null || attDef.Constant)
									  continue;

								  // Create new attribute reference and set properties from
								  // the attribute definition
								  using (var attRef = new AttributeReference())
								  {
									  // The reference starts as a copy of the definition, moved by
									  // the matrix. Its text begins as the definition's default
									  // value.
									  attRef.SetAttributeFromBlock(attDef, matrix);
									  attRef.Position = attDef.Position.TransformBy(matrix);
									  attRef.TextString = attDef.TextString;

									  if (attRef.Tag != null)
									  {
										  // Tags are compared case-insensitively, and every
										  // attribute whose tag matches gets the text. A null tag
										  // throws here, which the catch below turns into a logged
										  // false.
										  if (attRef.Tag.ToLower() == tag.ToLower())
										  {
											  attRef.TextString = text;
											  Log.Instance.Info("'" + tag + "' = '" + text + "'");
										  }
									  }

									  // Set the Attribute reference on the MultiLeader object using:
									  mleader.SetBlockAttribute(entId, attRef);
								  }
							  }
						  }
						  autocadPoint.Dispose();

						  return true;

					  }
					  catch (System.Exception e)
					  {
						  // Any failure is logged and reported as false instead of being thrown
						  // into the graph.
						  Log.Instance.Exception(e);
						  return false;
					  }
				  });
		}
		

		/// <summary>
		/// Creates an AutoCAD leader with just text
		/// </summary>
		/// <param name="obj"></param>
		/// <param name="text">The new text that the label will hold</param>
		/// <param name="displacement">The point where the text and leader will end</param>
		/// <param name="layer">The layer where the leader will be added in AutoCAD</param>
		/// <param name="block">The block where the leader should be added</param>
		/// <returns></returns>
		public static MLeader ByObjectText(Object obj, string text,
			Autodesk.DesignScript.Geometry.Vector displacement,
			[DefaultArgument("\"0\"")]string layer,
			[DefaultArgument("null")]Block block
			)
		{

			if (block == null) block = Document.Current.ModelSpace;
			return CommonConstruct<MLeader, ADB.MLeader>(layer, block,
				createAcObject: ctx => { return new ADB.MLeader(); },
				setAcObjectProperties: (ctx, mleader, existing) =>
				  {
					  try
					  {
						  AutoCADUtility.EnsureLayer(ctx, layer.GetLayer());
						  // Set Database defaults
						  mleader.SetDatabaseDefaults();
						  // This assures the use of MText in the AddLeaderLine function
						  mleader.ContentType = ADB.ContentType.MTextContent; // 2

						  // OBJECT
						  // for AddLeaderLine (param ptAttachment)
						  // Get the Dynamo-measured Centroid (BB) and convert to AutoCAD Point3d
						  var dynamoBB = obj.Extents;
						  // The leader's arrow starts at the bounding-box centre of the annotated
						  // object.
						  var autocadCentroid = GeometryConversion.DynamoToAutoCAD.ToPoint3d(dynamoBB.BoundingBoxCenterPoint());

						  // for MLeaderContentObject (MText)
						  // Get displacement and apply it to the objects centroid
						  var autocadDisplacement = GeometryConversion.DynamoToAutoCAD.ToVector3d(displacement);

						  // Calulate the point where the Leaderline is going to end in autocad using the displacement vector
						  var autocadPt = autocadCentroid + autocadDisplacement;

						  // MText
						  // reference: https://knowledge.autodesk.com/support/autocad/learn-explore/caas/sfdcarticles/sfdcarticles/How-to-modify-an-existing-MText-entity-by-using-the-ObjectARX-API-for-AutoCAD-Civil-3D.html

						  // Create the text and set its properties
						  ADB.MText newText = new ADB.MText();
						  // Set Database defaults
						  newText.SetDatabaseDefaults();
						  // Set the text object that will be used for the leader object text
						  newText.SetContentsRtf(text);
						  // The text is placed at the displaced point, and the leader line runs
						  // from the centroid to this text.
						  newText.Location = autocadPt;

						  // The new text location is the Final position
						  mleader.MText = newText;

						  // A simple Mleader that stars on top of the selected object and ends on the center of the defined MText 
						  mleader.AddLeaderLine(autocadCentroid);

						  return true;
					  }
					  catch (System.Exception e)
					  {
						  Log.Instance.Exception(e);
						  return false;
					  }
				  });
		}

		/// <summary>
		/// Creates an AutoCAD leader with a Point
		/// </summary>
		/// <param name="obj"></param>
		/// <param name="point">The point where the leader originates (the output will be a multileader with a MText attached containing the data input)</param>
		/// <param name="label">The block that contains the attributes that should be set</param>
		/// <param name="tag">The selected attribute that will be set</param>
		/// <param name="text">The new text that the label will hold</param>
		/// <param name="textHeight">Text height</param>
		/// <param name="textRotation">Text rotation in degrees</param>
		/// <param name="displacement">The point where the text and leader will end</param>
		/// <param name="layer">The layer where the leader will be added in AutoCAD</param>
		/// <param name="block">The block where the leader should be added</param>
		/// <returns></returns>
		public static MLeader ByObjectPoint(Object obj,
			[DefaultArgument("null")]Autodesk.DesignScript.Geometry.Point point,
			[DefaultArgument("null")]Block label,
			[DefaultArgument("\"\"")]string tag,
			[DefaultArgument("\"\"")]string text,
			[DefaultArgument("1.0")]double textHeight,
			[DefaultArgument("0.0")]double textRotation,
			[DefaultArgument("null")]Vector displacement,
			[DefaultArgument("\"0\"")]string layer,
			[DefaultArgument("null")]Block block
			)
		{
			// With no target block given, the leader goes into model space of the current
			// document.
			if (block == null) block = Document.Current.ModelSpace;
			return CommonConstruct<MLeader, ADB.MLeader>(layer, block,
				createAcObject: ctx => { return new ADB.MLeader(); },
				setAcObjectProperties: (ctx, mleader, existing) =>
				  {
					  try
					  {
						  AutoCADUtility.EnsureLayer(ctx, layer.GetLayer());

						  // Set Database defaults
						  mleader.SetDatabaseDefaults();

						  // OBJECT
						  // for AddLeaderLine (param ptAttachment)
						  Point3d autocadCentroid;

						  // Get the Dynamo-measured Centroid (BB) and convert to AutoCAD Point3d
						  if (point == null)
						  {
							  var dynamoBB = obj.Extents;
							  autocadCentroid = GeometryConversion.DynamoToAutoCAD.ToPoint3d(dynamoBB.BoundingBoxCenterPoint());
						  }
						  else
						  {
							  // An explicit point replaces the bounding-box centre as the arrow
							  // tip.
							  autocadCentroid = DynamoToAutoCAD.ToPoint3d(point);
						  }

						  // Default displacement
						  if (displacement == null)
						  {
							  // The fallback offset is (10,10,0) in drawing units. For example, a
							  // tip at (2,3,0) puts the content at (12,13,0).
							  displacement = DesignScript.Geometry.Vector.ByCoordinates(10, 10, 0);
						  }

						  // OBJECT
						  // for MLeaderContentObject (MText)
						  // Get displacement and apply it to the objects centroid
						  var autocadDisplacement = GeometryConversion.DynamoToAutoCAD.ToVector3d(displacement);

                          // Calulate the point where the Leaderline is going to end in autocad using the displacement vector
                          var autocadPt = autocadCentroid + autocadDisplacement;

						  // The new position of the leader is added to the original position to give a final position
						  var autocadPoint = DesignScript.Geometry.CoordinateSystem.ByOrigin(GeometryConversion.AutoCADToDynamo.ToPoint(autocadPt));

						  // A label selects block content. Without one, the leader gets MText
						  // content, so tag is ignored.
						  if (label != null) // If a block was provided
						  {

							  // Set that this is a block content
							  mleader.ContentType = ContentType.BlockContent; // = 1

							  ObjectId blkRecId = label.GetObjectId();
							  // ObjectId.Null means the label block has no drawing object, so
							  // nothing is built and false is returned.
							  if(blkRecId == ObjectId.Null)
							  {
								  Log.Instance.Error($"The block '{label}' is not valid");
								  return false;
							  }

						  // Set the Base Block that this annotation will be based on.
						  mleader.BlockContentId = label.GetObjectId();

						  // Adds a leader line that starts at the centroid of the object
						  mleader.AddLeaderLine(autocadCentroid);

						  // Set the position, where the block will be located, from displacement
						  mleader.BlockPosition = autocadPt;

						  // Sets block mode
						  mleader.BlockConnectionType = BlockConnectionType.ConnectExtents; // Default

							  // If the id is not a BlockTableRecord, the cast gives null and the
							  // block is used without filled attributes.
							  var blkRec = blkRecId.GetObject(OpenMode.ForRead) as BlockTableRecord;
							  var blockPosition = mleader.BlockPosition;
							  var blockPos = blockPosition.GetAsVector();
							  // This is a pure translation to the block position, so attribute
							  // definitions keep their offsets from the block origin.
							  var matrix = Matrix3d.Displacement(blockPos);
							  if (blkRec != null)
							  {
								  foreach (var entId in blkRec)
								  {
									  // Get Attribute Definition
									  var attDef = entId.GetObject(OpenMode.ForRead) as AttributeDefinition;
									  // Non-attribute entities are skipped, and so are constant
									  // attributes.
									  if (attDef == null || attDef.Constant) continue;

									  // Create new attribute reference and set properties from
									  // the attribute definition
									  using (var attRef = new AttributeReference())
									  {
										  attRef.SetAttributeFromBlock(attDef, matrix);
										  attRef.Position = attDef.Position.TransformBy(matrix);
										  attRef.TextString = attDef.TextString;

										  if (attRef.Tag != null)
										  {
											  // Only a null or empty tag skips the comparison. A
											  // whitespace-only tag is still compared, and it
											  // matches only an attribute tag of that same
											  // whitespace.
											  if (!string.IsNullOrEmpty(tag) || !string.IsNullOrWhiteSpace(tag))
											  {
												  // The comparison is case-insensitive, and every
												  // matching attribute gets the text.
												  if (attRef.Tag.ToLower() == tag.ToLower())
												  {
													  attRef.TextString = text;
													  Log.Instance.Info("'" + tag + "' = '" + text + "'");
												  }
											  }
										  }

										  // Set the Attribute reference on the MultiLeader object using:
										  mleader.SetBlockAttribute(entId, attRef);
									  }
								  }
							  }

						  }
						  else // if no block was provided
						  {
							  // create an MText as part of this multileader;
							  // MText must exist before setting some properties such as:
							  // DefaultMText.Width
							  // DefaultMText.Height


							  if (string.IsNullOrEmpty(text) || string.IsNullOrWhiteSpace(text))
							  {
								  // Blank text falls back to the object's runtime class name
								  // followed by its handle, so the label always shows something.
								  text = $"{obj.InternalDBObject.GetRXClass().Name} {obj.InternalDBObject.Handle}";
							  }
							  
							  // The content type is set before the MText is assigned, which keeps
							  // AddLeaderLine attaching to text.
							  mleader.ContentType = ContentType.MTextContent; // = 2

							  // The temporary MText is built in the target block with the
							  // requested height and rotation at the displaced point.
							  var mtext = DynamoNodes.Temp.MText.ByPointTextRotation(GeometryConversion.AutoCADToDynamo.ToPoint(autocadPt), text, layer, textHeight, textRotation, block);

							  // The new text location is the Final position
							  mleader.MText = mtext.Internal;

							  // A simple Mleader that stars on top of the selected object and ends on the center of the defined MText 
							  mleader.AddLeaderLine(autocadCentroid);

							  // After its content has been assigned to the leader, the temporary
							  // MText entity is deleted, so no separate text object remains in the
							  // block.
							  mtext.Delete();
						  }

						  autocadPoint.Dispose();

						  // Leader Annotation Creation
						  // ref: https://knowledge.autodesk.com/support/autocad/troubleshooting/caas/sfdcarticles/sfdcarticles/Drawing-an-Multileader-with-custom-text-and-block-using-ObjectARX-API-.html

						  return true;
					  }
					  catch (System.Exception e)
					  {
						  // Any failure is logged and reported as false instead of being thrown
						  // into the graph.
						  Log.Instance.Exception(e);
						  return false;
					  }
				  });
		}


		#endregion

		#region Private Methods
		/// <summary>
		/// Adds a leader in the leader mleader object in AutoCAD
		/// </summary>
		/// <param name="leaders">Amount according to the lengths of the objects </param>
		/// <returns></returns>
		private MLeader AddLeaders(int leaders)
		{
			using (var documentContext = new DocumentContext(Document.Current.AcDocument))
			{
				var mleader = documentContext.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite) as ADB.MLeader;
				for (int i = 0; i < leaders; i++)
				{
					// Each pass adds a new leader cluster with one line.
					var curIndex = mleader.AddLeader();
					mleader.AddLeaderLine(curIndex);
					// Leader i gets a dogleg pointing along -X, tilted by i units of Y, so the
					// leaders fan out instead of overlapping.
					mleader.SetDogleg(curIndex, -1*Vector3d.XAxis+i*Vector3d.YAxis);
					// For example, with i = 2 the last vertex is the text location plus (-1,2,0).
					// A count of zero or less adds nothing.
					mleader.SetLastVertex(curIndex, mleader.TextLocation - 1 * Vector3d.XAxis + i * Vector3d.YAxis);
				}
			}
			return this;
		}

		/// <summary>
		/// Removes the leader in the list of leaders of the mleader object in AutoCAD
		/// </summary>
		/// <param name="index"></param>
		/// <returns></returns>
		public MLeader RemoveLeaderByIndex(int index)
		{
			using (var documentContext = new DocumentContext(Document.Current.AcDocument))
			{
				var mleader = documentContext.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite) as ADB.MLeader;
				// The index refers to the leader list of the multileader, which is opened for
				// write inside the document context.
				mleader.RemoveLeader(index);
			}
			return this;
		}

		/// <summary>
		/// Makes true or false the active background of the attached MText
		/// </summary>
		/// <param name="active"></param>
		/// <returns></returns>
		public MLeader UseBackgroundFill(bool active)
		{
			using (var documentContext = new DocumentContext(Document.Current.AcDocument))
			{
				var mleader = documentContext.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite) as ADB.MLeader;
				// A leader with block content has no MText, and it is returned unchanged.
				var mtext = mleader.MText;
				if (mtext == null)
				{
					return this;
				}
				mtext.BackgroundFill = active;
				// Both flags follow the input, so turning the fill on also fills with the drawing
				// background colour.
				mtext.UseBackgroundColor = active;
				// The edited MText is assigned back so the changes reach the leader.
				mleader.MText = mtext;
			}
			return this;
		}

		/// <summary>
		/// Sets the background color of the attached MText that is a fil
		/// </summary>
		/// <param name="colorInput">Can be a System or AutoCAD Color or a string with the name of the color to fill</param>
		/// <returns> </returns>
		public MLeader UseBackgroundColorFill(object colorInput)
		{
			// The colour is resolved before the document is opened. Any input accepted by
			// GetColor, including a colour name, is allowed.
			var color = colorInput.GetColor();
			using (var documentContext = new DocumentContext(Document.Current.AcDocument))
			{
				var mleader = documentContext.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite) as ADB.MLeader;
				var mtext = mleader.MText;
				if (mtext == null)
				{
					return this;
				}

				// Turning off the background-colour flag lets the explicit fill colour take
				// effect.
				mtext.UseBackgroundColor = false;
				mtext.BackgroundFill = true;
                // When the colour is null, the fill is still switched on and keeps its current
                // colour. An error is logged.
                if (color != null)
                {
					mtext.BackgroundFillColor = color;
				}
                else
                {
					Log.Instance.Error("The color is null");
				}
				
				// The edited MText is assigned back so the changes reach the leader.
				mleader.MText = mtext;
			}
			return this;
		}

		/// <summary>
		/// Modifies the content of the attached MText in the AutoCAD multileader
		/// </summary>
		/// <param name="text">Text to be added to the MText in AutoCAD</param>
		/// <returns></returns>
		public MLeader SetTextContent(string text)
		{
			// Null, empty or whitespace-only text leaves the leader unchanged.
			if (string.IsNullOrEmpty(text) || string.IsNullOrWhiteSpace(text))
			{
				return this;
			}

			// We need the Document Context to modify the properties of the object in the document
			using (var documentContext = new DocumentContext(Document.Current.AcDocument))
			{
				var mleader = documentContext.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite) as ADB.MLeader;
				
				// Block-content leaders have no MText to replace, so only a warning is logged.
				if(mleader.ContentType != ContentType.MTextContent)
                {
					Log.Instance.Warning("The MLeader Content Type is not MText");
					return this;
				}
				Log.Instance.Debug("Old: " + mleader.MText.Contents);

				// Create new MText
				var mtext = DynamoNodes.Temp.MText.ByPointTextRotation(this.Internal.TextLocation.ToPoint(), text, mleader.Layer, mleader.MText.TextHeight, mleader.MText.Rotation, null);

				// Set old MText to new MText
				mleader.MText = mtext.Internal;

				// The temporary MText entity is deleted once the leader holds its content.
				mtext.Delete();

				Log.Instance.Debug("New: " + mleader.MText.Contents);
			}
			return this;
		}

		#endregion

		#region Other Methods

		/// <summary>
		/// ToString
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			return $"MLeader";
		}

		#endregion
	}
}
