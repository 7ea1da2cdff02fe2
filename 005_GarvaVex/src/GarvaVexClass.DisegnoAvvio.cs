using System;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Collections.Generic;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.LayerManager;
using System.Threading;
using System.Security.AccessControl;
using System.Globalization;
using System.Runtime.Versioning;
using Autodesk.Civil.DatabaseServices.Styles;
using System.Security.Cryptography;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Arc = Autodesk.AutoCAD.DatabaseServices.Arc;
using Curve = Autodesk.AutoCAD.DatabaseServices.Curve;


// Extends the functioanality of AutoCAD/Civil 3D by providing the implementation of the 
// Autodesk.AutoCAD.Runtime.IExtensionApplication interface.
namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        //FUNZIONI        
        /// <summary>
        /// Crea corsia interna
        /// </summary>
        public void creaCorsiaInterna(Polyline3d pAllargamento)
        {
            try
            {
                Autodesk.AutoCAD.DatabaseServices.TransactionManager myTM =
                m_TransactionManager;

                // These methods work inside the transaction that is already on top of the
                // transaction manager. A caller must have started one before calling.
                Autodesk.AutoCAD.DatabaseServices.Transaction tr =
                        myTM.TopTransaction;
                {
                    //Open up the block table for read
                    BlockTable bt =
                        (BlockTable)tr.GetObject(
                            m_Database.BlockTableId,
                                OpenMode.ForRead
                        ) as BlockTable;

                    //Open the block table record Model space for write
                    BlockTableRecord btr =
                        (BlockTableRecord)tr.GetObject(
                            bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite
                        ) as BlockTableRecord;

                    List<Point2d> vettoreCurva = new List<Point2d>();
                    // The 3D vertices are flattened to 2D, dropping Z, because the offset is
                    // computed on a planar polyline.
                    foreach (ObjectId id in pAllargamento)
                    {
                        PolylineVertex3d vert = (PolylineVertex3d)tr.GetObject(id, OpenMode.ForRead);
                        vettoreCurva.Add(new Point2d(vert.Position.X, vert.Position.Y));
                    }                   
                                        
                    //Creo la corsia interna
                    DBObjectCollection corsia = disegnaPolilinea(vettoreCurva).GetOffsetCurves(LARG_CORSIA);

                    foreach (Entity ent in corsia)
                    {
                        btr.AppendEntity(ent);
                        tr.AddNewlyCreatedDBObject(ent, true);
                    }

                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo corsia interna (" + ex.Message + ")" + Convert.ToChar(10));
            }

        }

        /// <summary>
        /// unisce poiletee (restituisce un oggetto) in un vector di entità
        /// </summary>
        public void uniscePolilinee(Polyline3d pAllargamento, Entity[] entita)
        {
            try
            {
                // The entities are merged into pAllargamento. The originals are then erased so the
                // drawing keeps only the joined polyline. If the join throws, nothing is erased.
                pAllargamento.JoinEntities(entita);
                foreach (Entity ent in entita)
                {
                    ent.Erase(true);
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore unione polilinee (" + ex.Message + ")" + Convert.ToChar(10));
            }
        }

        public void uniscePolilinee2(Curve pAllargamento, Entity[] entita)
        {
            try
            {
                // This is the same as uniscePolilinee, but for any Curve, so 2D polylines and arcs
                // can also receive the joined entities.
                pAllargamento.JoinEntities(entita);
                foreach (Entity ent in entita)
                {
                    ent.Erase(true);
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore unione polilinee (" + ex.Message + ")" + Convert.ToChar(10));
            }
        }

        /// <summary>
        /// Crea una polilinea offset da un'altra polilinea
        /// </summary>
        public List<Point3d> calcolaPuntiEsterni(double inizio, double fine, double offset, double allargamento)
        {
            // Any exception leaves the list with the points gathered before it, and that list is
            // returned.
            List<Point3d> punti = new List<Point3d>();
            try
            {

                // misuro la larghezza della piazzola senza allargamento, da qui decido tutto        
                double puntoEN = 0;
                double puntoOrd = 0;

                // ciclo per inserimento valori nell'array           
                for (double i = inizio; i <= fine; i += DIM_PASSO)
                {
                    // Stations beyond EndingStation cannot be located on the alignment. The loop
                    // stops there and returns the points already collected.
                    if (i > m_Alignment.EndingStation)
                    {
                        m_Editor.WriteMessage("Lunghezza tracciato non sufficiente per calcolo allargamento" + Convert.ToChar(10));
                        break;
                    }

                    // Every point lies at a constant lateral distance, allargamento · offset, from
                    // the alignment at station i. Points are DIM_PASSO apart, and the end station
                    // is included when the step lands on it.
                    m_Alignment.PointLocation(i, allargamento * offset, ref puntoEN, ref puntoOrd);
                    Point3d p = new Point3d(puntoEN, puntoOrd, 0);
                    punti.Add(p);
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti esterni (" + ex.Message + ")" + Convert.ToChar(10));
            }

            return punti;
        }

        /// <summary>
        /// calcolo il punto di offset
        /// </summary>
        public Point3d calcolaOffset(double punto, double offset, double allargamento, double largCorsia)
        {

            // misuro la larghezza della piazzola senza allargamento, da qui decido tutto 

            Point3d p = new Point3d(0, 0, 0);

            try
            {
                
                double puntoEN = 0;
                double puntoOrd = 0;

                // This is a single point at the full widening plus the lane width. If
                // PointLocation fails, the origin (0,0,0) is returned, so callers cannot tell a
                // failure from a real point at the origin.
                m_Alignment.PointLocation(punto, (allargamento + largCorsia) * offset, ref puntoEN, ref puntoOrd);

                p = new Point3d(puntoEN, puntoOrd, 0);
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo offset (" + ex.Message + ")" + Convert.ToChar(10));
            }
            return p;

        }

        /// <summary>
        /// Crea i Punti di una polilinea offset da un'altra polilinea
        /// </summary>
        public List<Point3d> calcolaPuntiAllargamento(double inizio, double lunghezza,double lungIncr,double dirIncr, double offset, double allargamento, double largCorsia, double lungRacc,double lungTot)
        {
            // imposto l'array di puntti lato esterno e che poi passerò alla polilinea.
            List<Point3d> punti = new List<Point3d>();

            try
            {                               
                double puntoEN = 0;
                double puntoOrd = 0;

                double i = inizio;                

                while (i <= inizio+lunghezza)
                {
                    // If the ramp would run past the end of the alignment, the user is warned and
                    // the points computed so far are still returned.
                    if (i > m_Alignment.EndingStation)
                    {
                        m_Editor.WriteMessage("Lunghezza tracciato non sufficiente per calcolo allargamento" + Convert.ToChar(10));
                        break;
                    }

                    double passo;
                    //calcolo del passo nel tratto iniziale della rampa a curvatura crescente                                       
                    if(lungIncr <= (DIM_TRATTOINIZIO * 2))
                    {
                        // In the first stretch, up to twice DIM_TRATTOINIZIO, the widening grows
                        // with the square of lungIncr. For example, allargamento = 3 and lungRacc
                        // = 30 give 3 / 900 · 10² ≈ 0.333 at lungIncr = 10.
                        passo = allargamento / (30 * lungRacc) * Math.Pow(lungIncr, 2);
                    }

                    //calcolo del passo nel tratto intermedio a curvatura costante
                    else if (lungIncr <= lungRacc) 
                    {
                        // In the middle stretch the widening grows linearly with the distance past
                        // DIM_TRATTOINIZIO, and the slope is allargamento / lungRacc.
                        passo = allargamento / lungRacc * (lungIncr-DIM_TRATTOINIZIO);
                    }

                    //calcolo del passo nel tratto terminale della rampa a curvatura decrescente
                    else
                    {
                        // In the last stretch the curve mirrors the first one, measured back from
                        // lungTot. At lungIncr = lungTot it gives passo = allargamento, the full
                        // widening.
                        passo = allargamento - allargamento / (30 * lungRacc) * Math.Pow((lungTot - lungIncr), 2);

                    }
                    // The lateral distance is the widening plus the lane width. Multiplying by
                    // offset lets the caller choose the side of the alignment through its sign,
                    // and scale the distance through its size.
                    m_Alignment.PointLocation(i, (passo+largCorsia) * offset, ref puntoEN, ref puntoOrd);

                    // Each sample writes passo together with the curve parameters on one
                    // ";"-separated line, for checking the computed curve outside the CAD program.
                    scriveLog(passo.ToString()+";"+allargamento.ToString()+";"+lungRacc.ToString()+";"+lungTot.ToString()+";"+DIM_TRATTOINIZIO.ToString(), true);

                    Point3d p = new Point3d(puntoEN, puntoOrd, 0);
                    punti.Add(p);                   
                    // dirIncr sets whether the position on the widening ramp moves forward (+1) or
                    // backward (−1) while the station always advances. This lets the same formula
                    // draw a ramp that opens or one that closes.
                    lungIncr = lungIncr + (DIM_PASSO* dirIncr);
                    i = i + DIM_PASSO;
                    
                }



            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + Convert.ToChar(10));
            }


            return punti;
        }

        public List<Point3d> calcolaPuntiAllargamento2(double inizio, double lunghezza, double lungIncr, double dirIncr, double offset, double allargamento, double largCorsia, double lungTot)
        {
            // imposto l'array di puntti lato esterno e che poi passerò alla polilinea.
            List<Point3d> punti = new List<Point3d>();

            try
            {
                double puntoEN = 0;
                double puntoOrd = 0;

                double i = inizio;

                while (i <= inizio + lunghezza)
                {                    

                    //calcolo del passo nel tratto iniziale della rampa a curvatura crescente                                       
                    double passo = allargamento / (Math.Pow(DIM_TRATTOINIZIO, 2) * 2) * Math.Pow(lungIncr, 2);

                                                                                       
                    m_Alignment.PointLocation(i, (passo + largCorsia) * offset, ref puntoEN, ref puntoOrd);

                    scriveLog(passo.ToString() + ";" + allargamento.ToString() + ";" + (0).ToString() + ";" + lungTot.ToString() + ";" + DIM_TRATTOINIZIO.ToString(), true);

                    Point3d p = new Point3d(puntoEN, puntoOrd, 0);
                    punti.Add(p);
                    lungIncr = lungIncr + (DIM_PASSO * dirIncr);
                    i = i + DIM_PASSO;

                }



            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + Convert.ToChar(10));
            }


            return punti;
        }

        public List<Point3d> calcolaPuntiAllargamento3(double inizio, double lunghezza, double lungIncr, double dirIncr, double offset, double allargamento, double largCorsia, double lungTot)
        {
            // imposto l'array di puntti lato esterno e che poi passerò alla polilinea.
            List<Point3d> punti = new List<Point3d>();

            try
            {
                double puntoEN = 0;
                double puntoOrd = 0;

                double i = inizio;

                while (i <= inizio + lunghezza)
                {
                    //calcolo del passo nel tratto terminale della rampa a curvatura decrescente                                       
                    double passo = allargamento - allargamento / (Math.Pow(DIM_TRATTOINIZIO, 2) * 2) * Math.Pow((DIM_TRATTOINIZIO*2) - lungIncr, 2);

                    m_Alignment.PointLocation(i, (passo + largCorsia) * offset, ref puntoEN, ref puntoOrd);

                    scriveLog(passo.ToString() + ";" + allargamento.ToString() + ";" + (0).ToString() + ";" + lungTot.ToString() + ";" + DIM_TRATTOINIZIO.ToString(), true);

                    Point3d p = new Point3d(puntoEN, puntoOrd, 0);
                    punti.Add(p);
                    lungIncr = lungIncr + (DIM_PASSO * dirIncr);
                    i = i + DIM_PASSO;

                }



            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + Convert.ToChar(10));
            }


            return punti;
        }

        public Arc disegnaArco(Point3d puntoInizio, Point3d puntoMedio, Point3d puntoFine)
        {
            Arc arc = null;

            try
            {
                Autodesk.AutoCAD.DatabaseServices.TransactionManager myTM =
                m_TransactionManager;

                Autodesk.AutoCAD.DatabaseServices.Transaction tr =
                        myTM.TopTransaction;
                {
                    //Open up the block table for read
                    BlockTable bt =
                        (BlockTable)tr.GetObject(
                            m_Database.BlockTableId,
                                OpenMode.ForRead
                        ) as BlockTable;

                    //Open the block table record Model space for write
                    BlockTableRecord btr =
                        (BlockTableRecord)tr.GetObject(
                            bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite
                        ) as BlockTableRecord;

                    // The three points define the arc. The centre's Z is then forced to 0, so the
                    // arc is always drawn in the XY plane.
                    CircularArc3d arco = new CircularArc3d(puntoInizio, puntoMedio, puntoFine);

                    Point3d centro = new Point3d(arco.Center.X, arco.Center.Y, 0);

                    Vector3d normale = arco.Normal;
                    Vector3d referenceVector = arco.ReferenceVector;

                    Plane plane = new Plane(centro, normale);

                    // angle between the x axis of the plane and the vector 
                    double pAngle = referenceVector.AngleOnPlane(plane);

                    // Create with the TowParams constructor 
                    //performs an arc, passing the new options for directly assigning the center point, 
                    //the start and end parameter values, and providing the normal instead of the geometry extension.
                    arc = new Autodesk.AutoCAD.DatabaseServices.Arc(
                                   centro,
                                   normale,
                                   arco.Radius,
                                   (arco.StartAngle) + pAngle,
                                   (arco.EndAngle) + pAngle
                                   );

                    // The geometric arc is only a temporary helper for computing values. The
                    // database entity uses its numbers, not the object itself.
                    arco.Dispose();

                    btr.AppendEntity(arc as Entity);
                    tr.AddNewlyCreatedDBObject(arc, true);
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno curva (" + ex.Message + ")" + Convert.ToChar(10));
            }

            return arc;
        }

        public Polyline disegnaArcoPolilinea(Point2d puntoInizio, Point2d puntoMedio, Point2d puntoFine)
        {
            Polyline poli = null;

            try
            {
                Autodesk.AutoCAD.DatabaseServices.TransactionManager myTM =
                m_TransactionManager;

                Autodesk.AutoCAD.DatabaseServices.Transaction tr =
                        myTM.TopTransaction;
                {
                    //Open up the block table for read
                    BlockTable bt =
                        (BlockTable)tr.GetObject(
                            m_Database.BlockTableId,
                                OpenMode.ForRead
                        ) as BlockTable;

                    //Open the block table record Model space for write
                    BlockTableRecord btr =
                        (BlockTableRecord)tr.GetObject(
                            bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite
                        ) as BlockTableRecord;

                    poli = new Polyline();
                    {
                        // calcolo angolo dalla direzione riferimento
                        double direzioneRif = puntoInizio.GetVectorTo(puntoMedio).Angle;
                        // The bulge is stored on vertex 1, so it curves only the segment from the
                        // middle point to the end point. The segment from the start to the middle
                        // point stays straight.
                        double bulger = Math.Tan((puntoMedio.GetVectorTo(puntoFine).Angle - direzioneRif) / 2);

                        poli.AddVertexAt(0, puntoInizio, 0, 0, 0);
                        poli.AddVertexAt(1, puntoMedio, bulger, 0, 0);
                        poli.AddVertexAt(2, puntoFine, 0, 0, 0);
                        btr.AppendEntity(poli as Entity);
                        tr.AddNewlyCreatedDBObject(poli, true);
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno curva (" + ex.Message + ")" + Convert.ToChar(10));
            }

            return poli;
        }

        /// <summary>
        /// Disegna una polilinea
        /// </summary>
        public Polyline disegnaPolilinea(List<Point2d> punti)
        {
            Polyline poli = null;

            try
            {
                Autodesk.AutoCAD.DatabaseServices.TransactionManager myTM =
                m_TransactionManager;

                Autodesk.AutoCAD.DatabaseServices.Transaction tr =
                        myTM.TopTransaction;
                {
                    //Open up the block table for read
                    BlockTable bt =
                        (BlockTable)tr.GetObject(
                            m_Database.BlockTableId,
                                OpenMode.ForRead
                        ) as BlockTable;

                    //Open the block table record Model space for write
                    BlockTableRecord btr =
                        (BlockTableRecord)tr.GetObject(
                            bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite
                        ) as BlockTableRecord;

                    poli = new Polyline();
                    {
                        //con i punti mi disegno la polilinea
                        for (int i = 0; i < punti.Count; i++)
                        {
                            // Every vertex has zero bulge and zero width, so the result is made
                            // only of straight segments. An empty list produces a polyline with no
                            // vertices.
                            poli.AddVertexAt(i, punti[i], 0, 0, 0);
                        }

                        btr.AppendEntity(poli as Entity);
                        tr.AddNewlyCreatedDBObject(poli, true);                                         
                        
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno polilinea (" + ex.Message + ")" + Convert.ToChar(10));
            }

            return poli;
        }

        public Polyline3d disegnaPolilinea3d(List<Point3d> punti)
        {
            Polyline3d poli = null;

            try
            {
                Autodesk.AutoCAD.DatabaseServices.TransactionManager myTM =
                m_TransactionManager;

                Autodesk.AutoCAD.DatabaseServices.Transaction tr =
                        myTM.TopTransaction;
                {
                    //Open up the block table for read
                    BlockTable bt =
                        (BlockTable)tr.GetObject(
                            m_Database.BlockTableId,
                                OpenMode.ForRead
                        ) as BlockTable;

                    //Open the block table record Model space for write
                    BlockTableRecord btr =
                        (BlockTableRecord)tr.GetObject(
                            bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite
                        ) as BlockTableRecord;

                        //con i punti mi disegno la polilinea
                        Point3dCollection p = new Point3dCollection(punti.ToArray());

                        // Create the 3D polyline.
                        poli = new Polyline3d(Poly3dType.SimplePoly, p, false);

                        // Add the new object to the block table record and the transaction.
                        btr.AppendEntity(poli);
                        tr.AddNewlyCreatedDBObject(poli, true);
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno polilinea (" + ex.Message + ")" + Convert.ToChar(10));
            }

            return poli;
        }


        /// <summary>
        /// scrive un log su file dei punti dama da usare in Qgis (comando runtime disabilitato)
        /// </summary>
        public void scriveLog(string riga, bool append)
        {
        }


        /// <summary>
        /// scrive una progressiva in formato standard
        /// </summary>
        public string ScriviProgressiva(double p)
        {

            string sz_appo;

            char.Parse("0");

            double d_km = Math.Round(p / magnitudo, 9);

            // The fraction of p / magnitudo is printed with the invariant culture, so the
            // separator is always "." whatever the user's locale. Stripping "0." leaves only the
            // decimal digits, and the five appended zeros guarantee that Substring(0, 3) and
            // Substring(3, 2) have enough characters. For example, p / magnitudo = 2.35 gives "350000000"
            // + "00000" and the result "2+350.00". A whole value such as 4.0 gives "000000000"
            // + "00000" and the result "4+000.00".
            sz_appo = Math.Abs(d_km - Math.Truncate(d_km)).ToString("0.000000000", CultureInfo.InvariantCulture).Replace("0.", "") + "00000";

            if (p >= 0)
            {
                // Math.Truncate rounds toward zero and Math.Abs removes the sign, so the kilometre
                // part and the metre digits are always built from the magnitude.
                return Convert.ToString(Math.Abs(Math.Truncate(d_km))) + "+" + sz_appo.Substring(0, 3) + "." + sz_appo.Substring(3, 2);
            }
            else
            {
                // For a negative p the sign is added once in front. For example, -2.35 becomes
                // "-2+350.00", not "-3+650.00".
                return "-" + Convert.ToString(Math.Abs(Math.Truncate(d_km))) + "+" + sz_appo.Substring(0, 3) + "." + sz_appo.Substring(3, 2);
            }

        }
      


        /// <summary>
        /// This must run before any other method, because all of them use these fields. It reads
        /// the document that is active at the time of the call, so the values do not follow a later
        /// change of document.
        /// </summary>
        public void initGlobal()
        {
            m_DocManager = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
            m_MdiActiveDoc = m_DocManager.MdiActiveDocument;
            m_Database = m_MdiActiveDoc.Database;
            m_Editor = m_MdiActiveDoc.Editor;
            m_TransactionManager = m_MdiActiveDoc.Database.TransactionManager;
            // The decimal separator is read from the current culture and can be "," or ".".
            // ScriviProgressiva does not use it, because it formats with the invariant culture.
            m_sepdec = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator;
            m_CivilDoc = CivilApplication.ActiveDocument;
            m_tema = (short)Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("COLORTHEME");
        }

        /// <summary>
        /// This is called when the .NET assembly is loaded.
        /// </summary>
        public void Initialize()
        {
        }

        /// <summary>
        /// This is called when the .NET assembly is unloaded.
        /// </summary>
        public void Terminate()
        {
        }

    }
}
