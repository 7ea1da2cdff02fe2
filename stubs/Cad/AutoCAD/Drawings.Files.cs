// Stand-in for the AutoCAD API that opens, saves and copies between drawings: a drawing file is the
// host program's (its JSON drawing, read and written by the host, which hands its reader and writer
// over when it starts), DocumentCollection.Open opens one as a document beside the active one and
// CloseAndSave writes it back; WblockCloneObjects copies objects into another drawing under an owner
// there. Also the solids made on a surface: plain, each kept as its six corners (three on top, then
// three below), which TransformBy moves.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public partial class DocumentCollection
    {
        /// <summary>How the host program reads and writes its drawing files.</summary>
        internal static Func<string, Database> ReadDrawing = path => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable: no host to read " + path);
        internal static Action<Database, string> WriteDrawing = (db, path) => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable: no host to write " + path);

        /// <summary>Opens the drawing file as a document; the active document stays active.</summary>
        public Document Open(string fileName, bool forReadOnly)
        {
            var document = new Document(ReadDrawing(fileName), fileName);
            documents.Add(document);
            return document;
        }

        internal void Close(Document document) => documents.Remove(document);
    }

    public partial class Document : IDisposable
    {
        /// <summary>Writes the drawing to the file and closes the document.</summary>
        public void CloseAndSave(string fileName)
        {
            DocumentCollection.WriteDrawing(Database, fileName);
            Application.DocumentManager.Close(this);
        }

        public void Dispose() { }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DuplicateRecordCloning { NotApplicable = 0, Ignore = 1, Replace = 2, MangleName = 3 }

    /// <summary>Which object each copied one became.</summary>
    public class IdMapping : IDisposable
    {
        internal readonly Dictionary<ObjectId, ObjectId> Copies = new Dictionary<ObjectId, ObjectId>();
        public void Dispose() { }
    }

    public partial class Database
    {
        /// <summary>Copies the objects under the owner, in the owner's drawing: each copy holds what the object holds, lists copied too.</summary>
        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation)
        {
            DBObject owner = id.Object;
            foreach (ObjectId source in identifiers)
            {
                var copy = (DBObject)source.Object.Clone();
                owner.Database.Add(copy, owner);
                mapping.Copies[source] = copy.ObjectId;
            }
        }
    }

    public partial class Solid3d
    {
        internal List<Point3d> Corners { get; } = new List<Point3d>();

        public override Extents3d GeometricExtents => Corners.Count > 0 ? Curve.Box(Corners) : base.GeometricExtents;

        public override void TransformBy(Matrix3d transform)
        {
            for (int i = 0; i < Corners.Count; i++)
                Corners[i] = Corners[i].TransformBy(transform);
        }
    }
}
