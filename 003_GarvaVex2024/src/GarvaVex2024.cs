/*
 * Shared state and helpers for a Civil 3D plugin class that draws lane-widening outlines and holds
 * the settings for alignment and profile checks. Static fields keep handles to the active
 * document, database, editor, transaction manager and Civil document; initGlobal refreshes them.
 * The sampling methods walk m_Alignment in DIM_PASSO steps and turn each station and lateral
 * offset into a flat point with PointLocation. The drawing methods take those points and append
 * arcs or polylines to model space inside the caller's top transaction, so a transaction must be
 * open before they run. Prompt shows a modal yes/no dialog.
 */
using System;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;

using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using System.IO.Compression;

using Autodesk.AutoCAD.ApplicationServices.Core;

using System.Resources;

using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {

        #region Global Static AutoCAD variables 

        /// <summary>
        /// These static initializers run when the type is first used and read the document active
        /// at that moment, so a document must be open then; they keep pointing at it until
        /// initGlobal reassigns them.
        /// </summary>
        static DocumentCollection m_DocManager = AcApp.DocumentManager;
        static Document m_MdiActiveDoc = m_DocManager.MdiActiveDocument;
        static Database m_Database = m_MdiActiveDoc.Database;
        static Editor m_Editor = m_MdiActiveDoc.Editor;
        static Autodesk.AutoCAD.DatabaseServices.TransactionManager m_TransactionManager = m_MdiActiveDoc.Database.TransactionManager;
        static CivilDocument m_CivilDoc = CivilApplication.ActiveDocument;

        #endregion Global Static AutoCAD variables

        #region Custom Variables

        public Autodesk.AutoCAD.Geometry.Point3d m_position = new Autodesk.AutoCAD.Geometry.Point3d(0.0,0.0,0.0);

        public int decimalPosition = 6;

        // DATI STILI
        public string ALIGNMENT_STYLE = "CK2016_ALIGNMENT_STYLE";
        public string ALIGNMENT_LABELSET = "CK2016_ALIGNMENT_LABELSET";

        public string PROFILE_NAME = "CK2016_PROFILE_NAME";
        public string PROFILE_STYLE_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_LABELSET_NAME = "CK2016_PROFILE_LabelSET_NAME";
        public string PROFILE_LABEL_VEL_NAME = "Velocità";

        public string PROFILE_VIEW_NAME = "CK2016_PROFILE_VIEW_NAME";
        public string PROFILE_VIEW_STYLE_NAME_V = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILE_VIEW_STYLE_NAME_VP = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILE_VIEW_STYLE_NAME_R = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILEVIEW_BANDSET_STYLE_NAME = "CK2016_PROFILEVIEW_BANDSET_STYLE_NAME";
        public string PROFILEVIEW_PROFILE_BAND_STYLE_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";

        public string TABLE_PROFILECHECK_STYLE_NAME = "CK2016_TABLE_PROFILECHECK_STYLE_NAME";

        public string TABLE_TRACKLOSS_STYLE_NAME = "CK2016_TABLE_PROFILECHECK_STYLE_NAME";

        // DATI DEFAULT PER STILI DI VISTA
        public string PROFILE_VIEW_STYLE_1to1 = "Vista Perdita di tracciato [CK_ITA]";

        // DATI PER CALCOLO VERIFICA DI TRACCIATO
        public double COEF_SORPASSO = 5.5;
        public double COEF_CAMBIOCORSIA = 2.6;
        public double COEF_RMINDOSSI = 20;      // Valore minimale Raggio del dosso in metri
        public double COEF_RMINSACCHE = 40;     // Valore minimale Raggio della sacca in metri
        public double COEF_PASSOVELOCITAMT = 1;
        public double COEF_ACCELERAZIONEVERTMAX = 1;
        public double COEF_ALTEZZAOCCHIOH1 = 1.1;
        public double COEF_ALTEZZAOSTACOLOH2ARRESTO = 0.1;
        public double COEF_ALTEZZAOSTACOLOH2SORPASSO = 1.1;
        public double COEF_ALTEZZAFARI = 0.5;
        public double COEF_ANGOLOTETA = (0.017453292519943295);     // angolo teta dei fari (1 grado in radianti)
        public string COEF_TIPORACCORDO = "Raccordo";
        public string COEF_TIPOLIVELLETTA = "Livelletta";
        public string COEF_TIPODOSSO = "Raccordo";
        public string COEF_TIPOSACCA = "Sacca";

        public string PROFILE_STYLE_VIS_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_LABELSET_VIS_NAME = "CK2016_PROFILE_LabelSET_NAME";
        public string PROFILE_STYLE_VIS_NAME_OFF = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_LABEL_VIS_NAME = "Visibilità";

        public string PROFILE_VIEW_STYLE_VIS_NAME = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILE_VIEW_STYLE_VIS_NAME_R = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILEVIEW_BANDSET_STYLE_VIS_NAME = "CK2016_PROFILEVIEW_BANDSET_STYLE_NAME";

        public string PROFILE_STYLE_VISEFF_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISMIN_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISEFF_R_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISMIN_R_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VIS_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VISEFF_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VISMIN_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";

        public string ROAD_CLASS = "";
        public double ACCELERATION = 0;
        public bool RECALCULATEDS = false;
        /// <summary>
        /// Plain value record of one alignment sub-entity: station range, radius, type, turning
        /// sense, spiral direction and spiral in/out radii. Every field is a number, bool or enum,
        /// so it holds no database object.
        /// </summary>
        public struct myAlignmentSubEntity
        {
            public double StartStation;
            public double EndStation;
            public double Radius;
            public AlignmentSubEntityType AlignementType;
            public bool Clockwise;
            public SpiralDirectionType Direction;
            public double RadiusIn;
            public double RadiusOut;
        }

        /// <summary>
        /// Unlike myAlignmentSubEntity, this record carries references to Civil objects (sample
        /// line, corridor section, its calculated links) next to a station and a text code.
        /// </summary>
        public struct datiSezione
        {
            public double stazione;
            public string codice;
            public Autodesk.Civil.DatabaseServices.SampleLine linea;
            public Autodesk.Civil.DatabaseServices.CorridorSection sezione;
            public Autodesk.Civil.DatabaseServices.CalculatedLinkCollection links;
        }

        /// <summary>
        /// Pairs the ObjectId of a section sample line with the SectionView object.
        /// </summary>
        public struct vistaSezione
        {
            public Autodesk.AutoCAD.DatabaseServices.ObjectId idLineaSez;
            public Autodesk.Civil.DatabaseServices.SectionView vista;
        }

        public struct distRicomparsa
        {
            public double vel;
            public double dist;
        }

        /// <summary>
        /// One sampled station with its computed sight distance and the minimum distance it is
        /// compared against.
        /// </summary>
        public struct subDatiVis
        {
            public double StartStation;
            public double SightDistance;
	        public double MinimumSightDistance;
        }

        public struct flv {
            public string num;
            public double v;
            public double fl;
        }

        public struct ftv
        {
            public string num;
            public double v;
            public double ft;
        }

        public struct raggio
        {
            public string num;
            public double r;
            public double f;
        }
        public struct tangente
        {
            public Autodesk.AutoCAD.Geometry.Point3d pStazione;
            public double coeff;
        }

        public struct tangenteInt
        {
            public Autodesk.AutoCAD.Geometry.Point3d pStazione;
            public Autodesk.AutoCAD.Geometry.Point3d p2;
            public Autodesk.AutoCAD.Geometry.Point3dCollection pInt;
        }

        /// <summary>
        /// Station paired with a distance and a minimum distance.
        /// </summary>
        public struct tangentePerdita
        {
            public double stazione;
            public double dist;
            public double distMin;
        }

        public struct tangenteTest
        {
            public Autodesk.AutoCAD.Geometry.Point3d pStazione;
            public Autodesk.AutoCAD.Geometry.Point3d pInt;
        }

        #endregion

        #region Costanti

        // costanti AFC

        public double PASSOCALCOLO = 0.1;
        public double ALTOCCHIO = 1.1;
        public double TOLOCCHIO = 0.1;
        // file xml
        public string nomefile_classi_stradali = AssemblyDirectory + @"\classi_stradali.xml";
        public string nomefile_stili = AssemblyDirectory + @"\stili.xml";
        public string nomefile_parvis = AssemblyDirectory + @"\parvis.xml";
        public string nomefile_paralt = AssemblyDirectory + @"\paralt.xml";
        public string nomefile_distanze_ricomparsa = AssemblyDirectory + @"\distanze_ricomparsa.xml";

        public string errore = "";  // variabile contenente la descrizione dell'errore.

        // carreggiata
        public double LARG_CORSIA = 0;
        public int NUM_CORSIE = 0;
        public int RIDUZ_ALL = 0;
        public double DIST_CARR = 0;

        public double DIACURVA_MIN = 0.2;

        //ALTERNATIVA
        public double DIM_PASSO = 0.1;
        public double DIM_TRATTOINIZIO = 7.5;
        //FINE ALTERNATIVA

        // NOME LAYER
        public string LEFT_LANE_LAYER_NAME = "CKITA-CORSIA-SX";
        public string RIGHT_LANE_LAYER_NAME = "CKITA-CORSIA-DX";
        public string INT_LEFT_EDGE_LAYER_NAME = "CKITA-CIGLIO-INT-SX";
        public string INT_RIGHT_EDGE_LAYER_NAME = "CKITA-CIGLIO-INT-DX";
        public string INT_EDGE_LAYER_NAME = "CKITA-CIGLIO-INT";
        public string EST_LEFT_EDGE_LAYER_NAME = "CKITA-CIGLIO-EST-SX";
        public string EST_RIGHT_EDGE_LAYER_NAME = "CKITA-CIGLIO-EST-DX";

        #endregion Costanti

        #region Palette

        /// <summary>
        /// Static, so one palette set and one control exist for the whole session, created together
        /// with the other statics on first use of the type.
        /// </summary>
        static PaletteSet m_PaletteSet_ProfileCheck = new PaletteSet("CK ITALIA - Verifica Altimetrica");
        static ProfileCheckControl odProfileCheckControl = new ProfileCheckControl();

        #endregion

        #region Init Terminate

        public GarvaVex2024Class()   // Constructor
        {
        }

        /// <summary>
        /// Merges the geometry of every entity in entita into pAllargamento, then erases each
        /// source so only the joined curve stays. Erasing needs the entities open for write in a
        /// live transaction. The erase loop runs only after JoinEntities returns, so if the join
        /// throws nothing is erased and the error goes to the command line.
        /// </summary>
        public void uniscePolilinee2(Curve pAllargamento, params Autodesk.AutoCAD.DatabaseServices.Entity[] entita)
        {
            try
            {
                pAllargamento.JoinEntities(entita);
                foreach (Autodesk.AutoCAD.DatabaseServices.Entity entity in entita)
                {
                    entity.Erase(true);
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore unione polilinee (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
        }

        /// <summary>
        /// Samples points from station inizio to fine inclusive, one per DIM_PASSO, at lateral
        /// distance offset*allargamento; the sign of offset picks the side of the alignment.
        /// Example: 100 to 101 gives up to 11 points. Repeated addition of 0.1 can push the last
        /// value just above fine, so the end station may be left out. Z is always 0.
        /// </summary>
        public List<Point3d> calcolaPuntiEsterni(double inizio, double fine, double offset, double allargamento)
        {
            List<Point3d> pointList = new List<Point3d>();
            try
            {
                double easting = 0;
                double northing = 0;
                for (double i = inizio; i <= fine; i = i + DIM_PASSO)
                {
                    // Sampling stops at the end of the alignment and the points gathered so far
                    // are returned, so the list can be shorter than the range asked for.
                    if (i > m_Alignment.EndingStation)
                    {
                        m_Editor.WriteMessage("Lunghezza tracciato non sufficiente per calcolo allargamento" + System.Convert.ToChar(10));
                        break;
                    }
                    m_Alignment.PointLocation(i, offset * allargamento, ref easting, ref northing);
                    Point3d p = new Point3d(easting, northing, 0);
                    pointList.Add(p);
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti esterni (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return pointList;
        }

        /// <summary>
        /// Returns the flat point at station punto whose lateral distance is (allargamento +
        /// largCorsia) * offset. Example: allargamento 0.5, largCorsia 3.5, offset -1 gives -4.0.
        /// On an exception the result stays at the origin (0,0,0).
        /// </summary>
        public Point3d calcolaOffset(double punto, double offset, double allargamento, double largCorsia)
        {
            Point3d p = new Point3d(0, 0, 0);
            try
            {
                double easting = 0;
                double northing = 0;
                m_Alignment.PointLocation(punto, (allargamento + largCorsia) * offset, ref easting, ref northing);
                p = new Point3d(easting, northing, 0);
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo offset (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return p;
        }
        /// <summary>
        /// Samples a widening transition. lungIncr is the distance into the transition at the first
        /// station and moves by DIM_PASSO*dirIncr per step, so dirIncr -1 walks the law backwards.
        /// The lateral distance is (all + largCorsia) * offset, where all follows a parabola, then
        /// a straight line, then a mirrored parabola that reaches allargamento at lungTot.
        /// </summary>
        public List<Point3d> calcolaPuntiAllargamento(double inizio, double lunghezza, double lungIncr, double dirIncr, double offset, double allargamento, double largCorsia, double lungRacc, double lungTot)
        {
            List<Point3d> pointList = new List<Point3d>();
            try
            {
                double easting = 0;
                double northing = 0;
                for (double i = inizio; i <= inizio + lunghezza; i = i + DIM_PASSO)
                {
                    if (i > m_Alignment.EndingStation)
                    {
                        m_Editor.WriteMessage("Lunghezza tracciato non sufficiente per calcolo allargamento" + System.Convert.ToChar(10));
                        break;
                    }
                    double all;
                    // The three branches join smoothly at 2*DIM_TRATTOINIZIO = 15. At the other
                    // joint they match only when lungTot = lungRacc + 15. Example: allargamento 1,
                    // lungRacc 30, lungTot 45 gives 0 at 0, 0.25 at 15 from both first branches,
                    // 0.75 at 30 from both last branches, and 1 at 45. The literal 30 equals
                    // 4*DIM_TRATTOINIZIO only while that field is 7.5.
                    if (lungIncr <= DIM_TRATTOINIZIO * 2)
                        all = (allargamento / (30 * lungRacc)) * Math.Pow(lungIncr, 2);
                    else if (lungIncr <= lungRacc)
                        all = (allargamento / lungRacc) * (lungIncr - DIM_TRATTOINIZIO);
                    else
                        all = allargamento - (allargamento / (30 * lungRacc)) * Math.Pow(((lungTot) - lungIncr), 2);
                    m_Alignment.PointLocation(i, (all + largCorsia) * offset, ref easting, ref northing);
                    scriveLog(all.ToString() +";"+allargamento.ToString() + ";"+lungRacc.ToString() + ";"+lungTot.ToString() + ";"+DIM_TRATTOINIZIO.ToString(), true);
                    Point3d p = new Point3d(easting, northing, 0);
                    pointList.Add(p);
                    // Advances the transition distance in step with the station so both move
                    // DIM_PASSO per point.
                    lungIncr = lungIncr + DIM_PASSO * dirIncr;
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return pointList;
        }

        /// <summary>
        /// First half of a two-parabola S-curve: all =
        /// allargamento*lungIncr²/(2*DIM_TRATTOINIZIO²). With the default 7.5 the divisor is 112.5,
        /// so allargamento 1 gives 0 at lungIncr 0 and 0.5 at 7.5. Used together with
        /// calcolaPuntiAllargamento3, which starts from the same value and slope.
        /// </summary>
        public List<Point3d> calcolaPuntiAllargamento2(double inizio, double lunghezza, double lungIncr, double dirIncr, double offset, double allargamento, double largCorsia, double lungTot)
        {
            List<Point3d> pointList = new List<Point3d>();
            try
            {
                double easting = 0;
                double northing = 0;
                for (double i = inizio; i <= inizio + lunghezza; i = i + DIM_PASSO)
                {
                    double all;
                    all = (allargamento / (Math.Pow(DIM_TRATTOINIZIO,2)*2)) * Math.Pow(lungIncr, 2);
                    m_Alignment.PointLocation(i, (all + largCorsia) * offset, ref easting, ref northing);
                    scriveLog(all.ToString() + ";" + allargamento.ToString() + ";" + 0.ToString() + ";" + lungTot.ToString() + ";" + DIM_TRATTOINIZIO.ToString(), true);
                    Point3d p = new Point3d(easting, northing, 0);
                    pointList.Add(p);
                    lungIncr = lungIncr + DIM_PASSO * dirIncr;
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return pointList;
        }
        /// <summary>
        /// Second half of the S-curve: all = allargamento - allargamento*(2*DIM_TRATTOINIZIO -
        /// lungIncr)²/112.5 with the defaults. With allargamento 1 it gives 0.5 at lungIncr 7.5,
        /// matching calcolaPuntiAllargamento2 there with equal slope, and 1 at 15.
        /// </summary>
        public List<Point3d> calcolaPuntiAllargamento3(double inizio, double lunghezza, double lungIncr, double dirIncr, double offset, double allargamento, double largCorsia, double lungTot)
        {
            List<Point3d> pointList = new List<Point3d>();
            try
            {
                double easting = 0;
                double northing = 0;
                for (double i = inizio; i <= inizio + lunghezza; i = i + DIM_PASSO)
                {
                    double all = allargamento - (allargamento / (Math.Pow(DIM_TRATTOINIZIO, 2) * 2)) * Math.Pow(2 * DIM_TRATTOINIZIO - lungIncr, 2);
                    m_Alignment.PointLocation(i, (all + largCorsia) * offset, ref easting, ref northing);
                    scriveLog(all.ToString() + ";" + allargamento.ToString() + ";" + 0.ToString() + ";" + lungTot.ToString() + ";" + DIM_TRATTOINIZIO.ToString(), true);
                    Point3d p = new Point3d(easting, northing, 0);
                    pointList.Add(p);
                    lungIncr = lungIncr + DIM_PASSO * dirIncr;
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return pointList;
        }


        /// <summary>
        /// Builds the arc through three points as a database Arc in model space. CircularArc3d
        /// measures its angles from its own reference vector, while Arc measures from the X axis of
        /// the plane, so the angle of the reference vector on that plane is added to both ends. The
        /// centre's Z is set to 0, so the points should lie in the XY plane. Without an open top
        /// transaction the call fails, a message is written and null is returned.
        /// </summary>
        public Arc disegnaArco(Point3d puntoInizio, Point3d puntoMedio, Point3d puntoFine)
        {
            Arc arc = null;
            try
            {
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    // Find model space
                    BlockTable btable = trans.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msBTR = trans.GetObject(btable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    CircularArc3d arc3d = new CircularArc3d(puntoInizio, puntoMedio, puntoFine);
                    Point3d center = new Point3d(arc3d.Center.X, arc3d.Center.Y, 0.0);
                    Vector3d normal = arc3d.Normal;
                    Vector3d referenceVector = arc3d.ReferenceVector;
                    Plane plane = new Plane(center, normal);
                    // Offset between the two angle bases. Without it the arc would be drawn
                    // rotated about its centre.
                    double angle = referenceVector.AngleOnPlane(plane);
                    arc = new Arc(center, normal, arc3d.Radius, arc3d.StartAngle + angle, arc3d.EndAngle + angle);
                    arc3d.Dispose();
                    msBTR.AppendEntity(arc);
                    trans.AddNewlyCreatedDBObject(arc, true);
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno curva (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return arc;
        }

        /// <summary>
        /// Draws a three-vertex polyline: a straight segment from start to middle, then an arc from
        /// middle to end that is tangent to that segment. The bulge is tan((a2 - a1)/2), where a2 -
        /// a1 is the turn between the two chords; the arc's included angle is twice that. Example:
        /// (0,0), (10,0), (20,10) gives a1 0, a2 π/4 and bulge tan(π/8) ≈ 0.414, a quarter circle
        /// with centre (10,10). Because tan repeats every π, a chord angle that wraps past 0 still
        /// gives the same bulge.
        /// </summary>
        public Polyline disegnaArcoPolilinea(Point2d puntoInizio, Point2d puntoMedio, Point2d puntoFine)
        {
            Polyline polyline = null;
            try
            {
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    // Find model space
                    BlockTable btable = trans.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msBTR = trans.GetObject(btable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    polyline = new Polyline();
                    {
                        double a1 = puntoInizio.GetVectorTo(puntoMedio).Angle;
                        double a2 = puntoMedio.GetVectorTo(puntoFine).Angle;
                        double b1 = Math.Tan((a2 - a1) / 2);

                        polyline.AddVertexAt(0, puntoInizio, 0.0, 0.0, 0.0);
                        // A bulge on vertex 1 curves the segment that starts at vertex 1, so the
                        // first segment stays straight.
                        polyline.AddVertexAt(1, puntoMedio, b1, 0.0, 0.0);
                        polyline.AddVertexAt(2, puntoFine, 0.0, 0.0, 0.0);

                        msBTR.AppendEntity(polyline);
                        trans.AddNewlyCreatedDBObject(polyline, true);
                    }
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno curva (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return polyline;
        }

        /// <summary>
        /// Appends an open lightweight polyline with straight segments through the points in list
        /// order. Any Z values are dropped because the input is 2D.
        /// </summary>
        public Polyline disegnaPolilinea(List<Point2d> punti)
        {
            Polyline polyline = null;
            try
            {
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    // Find model space
                    BlockTable btable = trans.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msBTR = trans.GetObject(btable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    polyline = new Polyline();
                    {
                        for (int i = 0; i < punti.Count; i++)
                        {
                            polyline.AddVertexAt(i, punti[i], 0.0, 0.0, 0.0);
                        }
                        msBTR.AppendEntity(polyline);
                        trans.AddNewlyCreatedDBObject(polyline, true);
                    }
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno polilinea (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return polyline;
        }

        /// <summary>
        /// Appends an open SimplePoly 3D polyline through the points in list order, keeping their Z
        /// values, unlike disegnaPolilinea.
        /// </summary>
        public Polyline3d disegnaPolilinea3d(List<Point3d> punti)
        {
            Polyline3d polyline = null;
            try
            {
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    // Find model space
                    BlockTable btable = trans.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                    BlockTableRecord msBTR = trans.GetObject(btable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                    Point3dCollection pts = new Point3dCollection(punti.ToArray());
                    polyline = new Polyline3d(Poly3dType.SimplePoly, pts, false);
                    msBTR.AppendEntity(polyline);
                    trans.AddNewlyCreatedDBObject(polyline, true);
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno polilinea (" + ex.Message + ")" + System.Convert.ToChar(10));
            }
            return polyline;
        }

        public void scriveLog(string riga, bool append)
        {
        }

        #endregion Init Terminate

        #region Other methods

        /// <summary>
        /// Points every static handle at the document active now and reads the current culture's
        /// decimal separator into m_sepdec. The fields are static, so this changes them for all
        /// instances. It needs to run before the helpers whenever the active document may have
        /// changed since the type was loaded.
        /// </summary>
        public void initGlobal()
        {
            m_DocManager = AcApp.DocumentManager;
            m_MdiActiveDoc = m_DocManager.MdiActiveDocument;
            m_Database = m_MdiActiveDoc.Database;
            m_Editor = m_MdiActiveDoc.Editor;
            m_TransactionManager = m_MdiActiveDoc.Database.TransactionManager;
            m_sepdec = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            m_CivilDoc = CivilApplication.ActiveDocument;
        }
        #endregion Other methods

        public void Initialize() { }
        public void Terminate() { }
    }

    /// <summary>
    /// Shows a modal yes/no prompt. "Si" returns OK and is also triggered by Enter through
    /// AcceptButton; "No" returns Cancel, as does closing the window.
    /// </summary>
    public static class Prompt
    {
        public static DialogResult ShowDialog(string text, string caption)
        {
            Form prompt = new Form()
            {
                Width = 500,
                Height = 150,
                FormBorderStyle = FormBorderStyle.FixedDialog,
                Text = caption,
                StartPosition = FormStartPosition.CenterScreen
            };
            System.Windows.Forms.Label textLabel = new System.Windows.Forms.Label() { Left = 50, Top = 20, Width = 350, Height = 150, Text = text };
            Button confirmation = new Button() { Text = "Si", Left = 50, Width = 100, Top = 70, DialogResult = DialogResult.OK };
            Button cancel = new Button() { Text = "No", Left = 350, Width = 100, Top = 70, DialogResult = DialogResult.Cancel };
            // Closes the form when "Si" is clicked; the button's DialogResult sets the value that
            // ShowDialog returns.
            confirmation.Click += (sender, e) => { prompt.Close(); };
            prompt.Controls.Add(confirmation);
            prompt.Controls.Add(cancel);
            prompt.Controls.Add(textLabel);
            prompt.AcceptButton = confirmation;
            return prompt.ShowDialog();
        }
    }

}
