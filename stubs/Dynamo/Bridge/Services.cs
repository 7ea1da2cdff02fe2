// Stand-in for Dynamo for Civil 3D's services (Autodesk.AutoCAD.DynamoApp.Services): the
// document context that opens a transaction on a drawing and commits it when disposed, and the
// object descriptors that say which node wrapper stands for each kind of drawing object.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.DynamoApp.Services
{
    public class DocumentContext : IDisposable
    {
        public DocumentContext(Document document) : this(document, document.Database) { }
        /// <summary>On a drawing's database: the open document that holds it, if it is open.</summary>
        public DocumentContext(Database database) : this(MdiActiveDocument?.Database == database ? MdiActiveDocument : null, database) { }

        private DocumentContext(Document document, Database database)
        {
            Document = document;
            Database = database;
            Transaction = database.TransactionManager.StartTransaction();
        }

        public Document Document { get; }
        public Database Database { get; }
        public Transaction Transaction { get; }

        public static Document MdiActiveDocument => Application.DocumentManager.MdiActiveDocument;
        public static Document StartupDocument => Application.DocumentManager.MdiActiveDocument;

        /// <summary>Commits what was done in the context.</summary>
        public void Dispose() => Transaction.Commit();
    }

    public class ObjectDescriptor
    {
        internal ObjectDescriptor(Type objectType, Func<DBObject, bool, object> dynamoCreator) { ObjectType = objectType; DynamoCreator = dynamoCreator; }
        public Type ObjectType { get; }

        /// <summary>Makes the node wrapper of a drawing object (the object, whether Dynamo owns it).</summary>
        public Func<DBObject, bool, object> DynamoCreator { get; }
    }

    public static class ObjectDescriptors
    {
        private static readonly Dictionary<Type, ObjectDescriptor> descriptors = new Dictionary<Type, ObjectDescriptor>();

        static ObjectDescriptors() => Civil.DynamoNodes.Registration.Register();

        /// <summary>Registers (or replaces) the wrapper maker of a kind of drawing object.</summary>
        public static void Register(Type objectType, Func<DBObject, bool, object> dynamoCreator) => descriptors[objectType] = new ObjectDescriptor(objectType, dynamoCreator);

        /// <summary>The descriptor of the object's own kind or of the nearest kind it derives from.</summary>
        public static ObjectDescriptor GetDescriptorById(ObjectId id)
        {
            Type type;
            using (Transaction tr = id.Database.TransactionManager.StartTransaction())
                type = tr.GetObject(id, OpenMode.ForRead).GetType();
            for (Type t = type; t != null; t = t.BaseType)
                if (descriptors.TryGetValue(t, out ObjectDescriptor d))
                    return d;
            return new ObjectDescriptor(typeof(DBObject), (o, owned) => DynamoNodes.Object.InternalMakeObject(o, owned));
        }
    }
}
