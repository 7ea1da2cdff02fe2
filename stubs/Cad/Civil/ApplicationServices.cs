// Stand-in for Autodesk.Civil.ApplicationServices: the civil view of the active drawing.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using AcadApplication = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.Civil.ApplicationServices
{
    /// <summary>
    /// Lists a drawing's civil objects by scanning its database for objects of each type on every
    /// call.
    /// </summary>
    public static class CivilApplication
    {
        public static CivilDocument ActiveDocument => new CivilDocument(AcadApplication.DocumentManager.MdiActiveDocument.Database);
    }

    public partial class CivilDocument
    {
        private readonly Database database;
        internal CivilDocument(Database database) { this.database = database; }
        public static CivilDocument GetCivilDocument(Database database) => new CivilDocument(database);
        public Settings.SettingsRoot Settings => Autodesk.Civil.Settings.SettingsRoot.Of(database);
        public DatabaseServices.Styles.StylesRoot Styles => DatabaseServices.Styles.StylesRoot.Of(database);

        /// <summary>The alignments of the drawing, in the order they were added.</summary>
        public ObjectIdCollection GetPipeNetworkIds() => new ObjectIdCollection(database.Objects.OfType<Network>().Select(n => n.ObjectId).ToArray());
        public ObjectIdCollection GetSurfaceIds() => new ObjectIdCollection(database.Objects.OfType<Autodesk.Civil.DatabaseServices.Surface>().Select(s => s.ObjectId).ToArray());
        public ObjectIdCollection GetAlignmentIds() => new ObjectIdCollection(database.Objects.OfType<Alignment>().Select(a => a.ObjectId).ToArray());
        /// <summary>
        /// Gives plain ids here, whereas in Civil 3D this property is a CorridorCollection.
        /// </summary>
        public ObjectIdCollection CorridorCollection => new ObjectIdCollection(database.Objects.OfType<Corridor>().Select(c => c.ObjectId).ToArray());
    }
}
