/*
 * Rebuilds two companion profiles of the alignment in m_Alignment: a curvature diagram ("raggi
 * curvatura") and a design-speed diagram ("velocità progetto"). Each one is found by name among
 * the alignment's profiles or created, then emptied. The method first walks the alignment's
 * entities into the Sequenza array, splitting lines and arcs at existing design-speed stations
 * unless RECALCULATEDS is set. It then walks that array, adding fixed tangents to the curvature
 * profile and, for lines and arcs, to the speed profile. With RECALCULATEDS set it also replaces
 * the alignment's design speeds with values from calcolaVP. It runs inside the caller's top
 * transaction and needs fields such as m_Alignment, m_CivilDoc, magnitudo and ROAD_CLASS set
 * before the call.
 */
using System;
using System.Collections.Generic;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using AECC_AG = Autodesk.Civil.DatabaseServices;
using ACC_AG = Autodesk.Civil.DatabaseServices;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// tipoCalcolo is only passed on to calcolaVP, so it matters only when RECALCULATEDS is
        /// true; the method returns nothing and leaves its results in m_RadiusProfile, m_VpProfile
        /// and, when recalculating, the alignment's DesignSpeeds.
        /// </summary>
        public void diagrammaVpRaggi(string tipoCalcolo)
        {
            // Any SystemException raised anywhere below ends the whole rebuild and is reported on
            // the command line by the catch at the bottom, so a failure can leave the profiles
            // partly rebuilt.
            try
            {
                // Uses the transaction that is already on top rather than starting a new one, so
                // the caller must have one open. The caller stays responsible for committing or
                // disposing that transaction.
                Autodesk.AutoCAD.DatabaseServices.Transaction myT = m_TransactionManager.TopTransaction;
                {
                    ObjectIdCollection selAlignmentIds;
                    selAlignmentIds = m_CivilDoc.GetAlignmentIds();

                    // PROFILE_NAME is a shared field and is overwritten here, so both profile
                    // names below, and any other code that reads PROFILE_NAME afterwards, follow
                    // the current alignment's name.
                    PROFILE_NAME = m_Alignment.Name;

                    // raggi
                    ObjectIdCollection y = m_Alignment.GetProfileIds();
                    // mProfile doubles as the "found" flag for the search loop: it stays non-null
                    // only when a name matched.
                    Profile mProfile = null;
                    ObjectId pid = ObjectId.Null;
                    // Profiles are matched on the exact name "<alignment name> - raggi curvatura";
                    // with duplicates the first match in GetProfileIds order wins.
                    foreach (ObjectId id in y)
                    {
                        // Each profile is opened for write while searching, so every profile of
                        // the alignment is opened in the caller's transaction, not only the one
                        // that matches.
                        mProfile = myT.GetObject(id, OpenMode.ForWrite) as Profile;
                        if ((mProfile.Name) == (PROFILE_NAME + " - raggi curvatura"))
                        {
                            pid = id;
                            break;
                        }
                        else
                        {
                            // Resetting to null on a mismatch is what makes the null test after
                            // the loop mean "not found"; without it the last profile inspected
                            // would be taken as a match.
                            mProfile = null;
                        }
                    }
                    if (mProfile == null)
                    {
                        // crea profilo
                        string currentLayer = m_Alignment.Layer;
                        // A missing curvature profile is created by layout on the alignment's own
                        // layer, using the configured style and label set names, and its id
                        // replaces the empty pid.
                        pid = Profile.CreateByLayout(PROFILE_NAME + " - raggi curvatura", m_CivilDoc, m_Alignment.Name, currentLayer, this.PROFILE_STYLE_NAME, this.PROFILE_LABELSET_NAME);
                    }
                    // pid now holds either the matched or the newly created profile, and the
                    // result is kept in m_RadiusProfile for the drawing loop further down.
                    m_RadiusProfile = myT.GetObject(pid, OpenMode.ForWrite) as Profile;
                    // All existing entities are removed so each call redraws the diagram from
                    // scratch instead of stacking new tangents on old ones.
                    m_RadiusProfile.Entities.Clear();

                    // velocità progetto
                    ObjectIdCollection x = m_Alignment.GetProfileIds();
                    // Same search-or-create sequence as above, this time for "<alignment name> -
                    // velocità progetto", again reusing mProfile as the found flag.
                    mProfile = null;
                    ObjectId pidVP = ObjectId.Null;
                    foreach (ObjectId id in x)
                    {
                        mProfile = myT.GetObject(id, OpenMode.ForWrite) as Profile;
                        if ((mProfile.Name) == (PROFILE_NAME + " - velocità progetto"))
                        {
                            pidVP = id;
                            break;
                        }
                        else
                        {
                            mProfile = null;
                        }
                    }
                    if (mProfile == null)
                    {
                        // crea profilo
                        string currentLayer = m_Alignment.Layer;
                        pidVP = Profile.CreateByLayout(PROFILE_NAME + " - velocità progetto", m_CivilDoc, m_Alignment.Name, currentLayer, this.PROFILE_STYLE_NAME, this.PROFILE_LABELSET_NAME);
                    }
                    // The speed profile is held in m_VpProfile and emptied just like the curvature
                    // profile, so both diagrams are always rebuilt together.
                    m_VpProfile = myT.GetObject(pidVP, OpenMode.ForWrite) as Profile;
                    m_VpProfile.Entities.Clear();


                    // Sequenza starts empty and grows by one slot through Array.Resize for every
                    // record; S counts the slots filled, so S always equals Sequenza.Length after
                    // each append.
                    myAlignmentSubEntity[] Sequenza;
                    Sequenza = new myAlignmentSubEntity[0];



                    ObjectIdCollection rProfilesList;
                    rProfilesList = m_Alignment.GetProfileIds();

                    // Get the first AlignmentEntity in the alignment  
                    int AEntities = m_Alignment.Entities.FirstEntity;
                    int I = 0;
                    // S is the index of the next free slot in Sequenza; every Array.Resize(ref
                    // Sequenza, S + 1) is followed by filling Sequenza[S] and then S++.
                    int S = 0;
                    // In recalculation mode every existing design speed is removed up front, by
                    // repeatedly deleting index 0 until the count reaches 0; the drawing loop adds
                    // new speeds later.
                    if (RECALCULATEDS == true)
                    {
                        while ((m_Alignment.DesignSpeeds.Count > 0))
                        {
                            // mangio tutte le velocità
                            m_Alignment.DesignSpeeds.Remove(0);
                        }
                    }
                    // Starting at Spiral means the very first line or arc gets no separator record
                    // in front of it, because the separator test below only fires after a Line or
                    // Arc.
                    AlignmentSubEntityType LastElementType = AlignmentSubEntityType.Spiral;

                    // Entities are visited as a chain: FirstEntity gives the first id, and
                    // EntityAfter moves on until the entity whose id equals LastEntity has been
                    // processed, which sets AEntities to -1.
                    while (AEntities != -1)
                    {
                        AlignmentEntity Entity = m_Alignment.Entities.EntityAtId(AEntities);

                        int subEntityCount = Entity.SubEntityCount;
                        for (int SubEntityIndex = 0; SubEntityIndex < subEntityCount; SubEntityIndex++)
                        {
                            // startStation is a working value: in the speed-split path below it is
                            // moved forward to each design-speed station that falls inside the
                            // sub-entity, while endStation keeps the sub-entity's own end.
                            double startStation = Entity[SubEntityIndex].StartStation;
                            double endStation = Entity[SubEntityIndex].EndStation;
                            AlignmentSubEntity subEntity = Entity[SubEntityIndex];

                            // With existing speeds kept, lines and arcs are cut at every
                            // design-speed station that lies inside them, so each piece can carry
                            // a single speed.
                            if (RECALCULATEDS == false)
                            {
                                bool manipolato = false;
                                // Spirals are never split at speed stations; they always take the
                                // unsplit path below because manipolato stays false for them.
                                if (subEntity.SubEntityType != AlignmentSubEntityType.Spiral)
                                {
                                    for (int X = 0; (X < m_Alignment.DesignSpeeds.Count); X++)
                                    {
                                        if (startStation <= m_Alignment.DesignSpeeds[X].Station
                                            && subEntity.EndStation >= m_Alignment.DesignSpeeds[X].Station)
                                        {
                                            manipolato = true;
                                            // LastElementType is reset and then set again by the
                                            // switch, so after a hit it always records the type of
                                            // the sub-entity being split.
                                            LastElementType = AlignmentSubEntityType.Spiral;
                                            switch (subEntity.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Line:
                                                    LastElementType = AlignmentSubEntityType.Line;
                                                    var line = (AlignmentSubEntityLine)subEntity;

                                                    // rettilineo prima della cambiata di velocità
                                                    try
                                                    {
                                                        // A piece is added only when the speed station lies
                                                        // strictly after startStation. A speed exactly at
                                                        // startStation adds no piece, only the separator
                                                        // below.
                                                        if (m_Alignment.DesignSpeeds[X].Station > startStation)
                                                        {
                                                            Array.Resize(ref Sequenza, S + 1);
                                                            myAlignmentSubEntity M;
                                                            M = new myAlignmentSubEntity();
                                                            M.StartStation = startStation;
                                                            M.EndStation = m_Alignment.DesignSpeeds[X].Station;
                                                            // Line records use Radius 0.0 and Clockwise true; a
                                                            // radius of 0 is what marks a straight, which the
                                                            // drawing loop plots at zero curvature.
                                                            M.Clockwise = true;
                                                            M.Radius = 0.0;
                                                            M.AlignementType = AlignmentSubEntityType.Line;
                                                            Sequenza[S] = M;
                                                            S++;

                                                        }
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }

                                                    // A separator record with Radius and RadiusIn both
                                                    // -1 follows every speed hit. The drawing loop skips
                                                    // such records, so they only mark the break in the
                                                    // sequence.
                                                    Array.Resize(ref Sequenza, S + 1);
                                                    Sequenza[S].Radius = -1;
                                                    Sequenza[S].RadiusIn = -1;
                                                    S++;
                                                    break;

                                                case AlignmentSubEntityType.Arc:
                                                    LastElementType = AlignmentSubEntityType.Arc;
                                                    var arc = (AlignmentSubEntityArc)subEntity;

                                                    //curva prima della cambiata di velocità
                                                    try
                                                    {
                                                        // Same split rule as for lines, but the arc's radius
                                                        // and turning sense are copied onto the piece before
                                                        // the speed station.
                                                        if (m_Alignment.DesignSpeeds[X].Station > startStation)
                                                        {
                                                            Array.Resize(ref Sequenza, S + 1);

                                                            myAlignmentSubEntity M;
                                                            M = new myAlignmentSubEntity();
                                                            M.StartStation = startStation;
                                                            M.EndStation = m_Alignment.DesignSpeeds[X].Station;
                                                            M.Radius = arc.Radius;
                                                            M.Clockwise = arc.Clockwise;
                                                            M.AlignementType = AlignmentSubEntityType.Arc;
                                                            Sequenza[S] = M;
                                                            S++;
                                                        }
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }

                                                    // As with lines, a separator follows every speed hit
                                                    // inside an arc, even when no piece was added before
                                                    // it.
                                                    Array.Resize(ref Sequenza, S + 1);
                                                    Sequenza[S].Radius = -1;
                                                    Sequenza[S].RadiusIn = -1;
                                                    S++;

                                                    break;

                                            }

                                            // Advancing startStation means the next speed station
                                            // inside this same sub-entity, and the leftover piece
                                            // added further down, both start from this station. A
                                            // speed exactly on a shared boundary, for example at
                                            // 100 between a line ending at 100 and an arc starting
                                            // at 100, hits both sub-entities and yields two
                                            // separators in a row.
                                            startStation = m_Alignment.DesignSpeeds[X].Station;
                                        }
                                    }
                                }

                                // The unsplit path adds the whole sub-entity with its own start
                                // and end stations.
                                if ((manipolato == false))
                                {
                                    // A separator goes between two consecutive line or arc
                                    // records. Because a spiral sets LastElementType to Spiral, no
                                    // separator is added next to a spiral.
                                    if (LastElementType == AlignmentSubEntityType.Line | LastElementType == AlignmentSubEntityType.Arc)
                                    {
                                        if (Entity[SubEntityIndex].SubEntityType == AlignmentSubEntityType.Line | Entity[SubEntityIndex].SubEntityType == AlignmentSubEntityType.Arc)
                                        {
                                            //inserimento elemento a raggio infinito fra ARCO e linea
                                            Array.Resize(ref Sequenza, S + 1);
                                            Sequenza[S].Radius = -1;
                                            Sequenza[S].RadiusIn = -1;
                                            S++;
                                        }
                                    }

                                    // Each case copies the API sub-entity into a
                                    // myAlignmentSubEntity record; the empty catch blocks mean a
                                    // failing record is skipped silently and the walk carries on.
                                    switch (subEntity.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            LastElementType = AlignmentSubEntityType.Arc;
                                            var arc = (AlignmentSubEntityArc)subEntity;
                                            try
                                            {
                                                Array.Resize(ref Sequenza, S + 1);

                                                myAlignmentSubEntity M;
                                                M = new myAlignmentSubEntity();
                                                M.StartStation = arc.StartStation;
                                                M.EndStation = arc.EndStation;
                                                // Arc records keep the radius and the Clockwise
                                                // flag, which the drawing loop turns into the sign
                                                // of the plotted curvature.
                                                M.Radius = arc.Radius;
                                                M.Clockwise = arc.Clockwise;
                                                M.AlignementType = AlignmentSubEntityType.Arc;
                                                Sequenza[S] = M;
                                                S++;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;

                                        case AlignmentSubEntityType.Line:
                                            LastElementType = AlignmentSubEntityType.Line;
                                            var line = (AlignmentSubEntityLine)subEntity;
                                            try
                                            {
                                                Array.Resize(ref Sequenza, S + 1);
                                                myAlignmentSubEntity M;
                                                M = new myAlignmentSubEntity();
                                                M.StartStation = line.StartStation;
                                                M.EndStation = line.EndStation;
                                                M.Clockwise = true;
                                                M.Radius = 0.0;
                                                M.AlignementType = AlignmentSubEntityType.Line;
                                                Sequenza[S] = M;
                                                S++;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;

                                        case AlignmentSubEntityType.Spiral:
                                            LastElementType = AlignmentSubEntityType.Spiral;
                                            var spiral = (AlignmentSubEntitySpiral)subEntity;
                                            try
                                            {
                                                Array.Resize(ref Sequenza, S + 1);
                                                myAlignmentSubEntity M;
                                                M = new myAlignmentSubEntity();
                                                M.StartStation = spiral.StartStation;
                                                M.EndStation = spiral.EndStation;
                                                // Spiral records keep entry and exit radii plus
                                                // direction; Radius is set to -1, so the separator
                                                // test in the drawing loop depends on RadiusIn
                                                // alone.
                                                M.RadiusIn = spiral.RadiusIn;
                                                M.RadiusOut = spiral.RadiusOut;
                                                M.Direction = spiral.Direction;
                                                M.Radius = -1;
                                                M.AlignementType = AlignmentSubEntityType.Spiral;
                                                Sequenza[S] = M;
                                                S++;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }
                                else
                                {
                                    // After one or more speed hits only the leftover piece from
                                    // the last speed station to the sub-entity end is added, and
                                    // only if it has positive length. A speed exactly at the end
                                    // therefore adds nothing here.
                                    if ((startStation < endStation))
                                    {
                                        // Spirals cannot reach this switch, because they never set
                                        // manipolato, so only arcs and lines are handled.
                                        switch (subEntity.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                    LastElementType = AlignmentSubEntityType.Arc;
                                                    var arc = (AlignmentSubEntityArc)subEntity;
                                                    try
                                                    {
                                                        Array.Resize(ref Sequenza, S + 1);
                                                        myAlignmentSubEntity M;
                                                        M = new myAlignmentSubEntity();
                                                        M.StartStation = startStation;
                                                        M.EndStation = endStation;
                                                        M.Radius = arc.Radius;
                                                        M.Clockwise = arc.Clockwise;
                                                        M.AlignementType = AlignmentSubEntityType.Arc;
                                                        Sequenza[S] = M;
                                                        S++;
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;

                                             case AlignmentSubEntityType.Line:
                                                    LastElementType = AlignmentSubEntityType.Line;
                                                    var line = (AlignmentSubEntityLine)subEntity;
                                                    try
                                                    {
                                                        Array.Resize(ref Sequenza, S + 1);
                                                        myAlignmentSubEntity M;
                                                        M = new myAlignmentSubEntity();
                                                        M.StartStation = startStation;
                                                        M.EndStation = endStation;
                                                        M.Clockwise = true;
                                                        M.Radius = 0.0;
                                                        M.AlignementType = AlignmentSubEntityType.Line;
                                                        Sequenza[S] = M;
                                                        S++;
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                        }
                                    }

                                }
                            }
                            else //troppo complicato il rimanipolamento della velocità di progetto in seguito alle definizioni di raggi
                            {
                                // In recalculation mode each sub-entity of positive length becomes
                                // exactly one record, spirals included, and no separators are ever
                                // added. Record positions in Sequenza therefore match the
                                // alignment's own sequence of pieces.
                                LastElementType = subEntity.SubEntityType;

                                if (startStation < endStation)
                                {
                                    switch (subEntity.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            LastElementType = AlignmentSubEntityType.Arc;

                                            var arc = (AlignmentSubEntityArc)subEntity;
                                            try
                                            {
                                                Array.Resize(ref Sequenza, S + 1);

                                                myAlignmentSubEntity M;
                                                M = new myAlignmentSubEntity();
                                                M.StartStation = startStation;
                                                M.EndStation = endStation;
                                                M.Radius = arc.Radius;
                                                M.Clockwise = arc.Clockwise;
                                                M.AlignementType = AlignmentSubEntityType.Arc;
                                                Sequenza[S] = M;
                                                S++;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }

                                            break;
                                         case AlignmentSubEntityType.Line:
                                            LastElementType = AlignmentSubEntityType.Line;
                                            var line = (AlignmentSubEntityLine)subEntity;
                                            try
                                            {
                                                Array.Resize(ref Sequenza, S + 1);
                                                myAlignmentSubEntity M;
                                                M = new myAlignmentSubEntity();
                                                M.StartStation = startStation;
                                                M.EndStation = endStation;

                                                M.Clockwise = true;
                                                M.Radius = 0.0;
                                                M.AlignementType = AlignmentSubEntityType.Line;
                                                Sequenza[S] = M;
                                                S++;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;

                                        case AlignmentSubEntityType.Spiral:
                                            LastElementType = AlignmentSubEntityType.Spiral;
                                            var spiral = (AlignmentSubEntitySpiral)subEntity;
                                            try
                                            {
                                                Array.Resize(ref Sequenza, S + 1);
                                                myAlignmentSubEntity M;
                                                M = new myAlignmentSubEntity();
                                                // The spiral record takes the spiral's own stations,
                                                // which here equal startStation and endStation
                                                // because nothing in this branch moves them.
                                                M.StartStation = spiral.StartStation;
                                                M.EndStation = spiral.EndStation;
                                                M.RadiusIn = spiral.RadiusIn;
                                                M.RadiusOut = spiral.RadiusOut;
                                                M.Direction = spiral.Direction;
                                                M.Radius = -1;
                                                M.AlignementType = AlignmentSubEntityType.Spiral;
                                                Sequenza[S] = M;
                                                S++;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }

                            }

                        }
                        // Comparing against LastEntity, rather than relying on EntityAfter alone,
                        // is what ends the entity walk.
                        if (Entity.EntityId != m_Alignment.Entities.LastEntity)
                        {
                            // Get the next AlignmentEntity
                            AEntities = Entity.EntityAfter;
                        }
                        else
                        {
                            // Exit the while loop
                            AEntities = -1;
                        }
                    }


                    // sLen is fixed here and counts every record, separators included; the drawing
                    // loop's first and last positions refer to this length.
                    int sLen = Sequenza.Length;


                    // Get the first AlignmentEntity in the alignment  
                    AEntities = m_Alignment.Entities.FirstEntity;
                    I = 0;

                    // calcolaStation is the station at which the next recalculated design speed
                    // will be stored. It starts at 0.0 and then follows the end of the last arc,
                    // line or spiral drawn.
                    double calcolaStation = 0.0;

                    for (int PLL = 0, loopTo = sLen - 1; PLL <= loopTo; PLL++, I += 1)
                    {

                        myAlignmentSubEntity T = Sequenza[PLL];
                        myAlignmentSubEntity T1 = default(myAlignmentSubEntity);
                        // T1 is filled with the following record only when one exists; at the last
                        // position it stays default.
                        if (PLL < sLen - 1)
                        {
                            T1 = Sequenza[PLL + 1];
                        }


                        // Separators have both Radius and RadiusIn at -1 and are skipped. Lines
                        // pass because their Radius is 0.0, arcs because of a real radius, and
                        // spirals because of a RadiusIn other than -1.
                        if (T.Radius != -1 | T.RadiusIn != -1)
                        {
                            switch (T.AlignementType)
                            {

                                case AlignmentSubEntityType.Arc:

                                    myAlignmentSubEntity T3;
                                    T3 = T;

                                    double coeff = 1.0;
                                    // Clockwise arcs plot above the axis and counter-clockwise
                                    // arcs below, through the sign in coeff.
                                    if ((T3.Clockwise == false))
                                    {
                                        coeff = -1.0;
                                    }

                                    Point2d startPoint;
                                    Point2d endPoint;

                                    double ivp;
                                    if ((double.IsInfinity(T3.Radius) == false))
                                    {
                                        // The plotted value is curvature scaled by magnitudo. For
                                        // example, Radius 500 with magnitudo 1000 gives 2.0, or
                                        // -2.0 for a counter-clockwise arc.
                                        ivp = (1 / T3.Radius * magnitudo) * coeff;
                                    }
                                    else
                                    {
                                        // An infinite radius is plotted at 0, the same level a
                                        // line is drawn at.
                                        ivp = 0.0;
                                    }
                                    // Both points share the same elevation, so an arc shows as a
                                    // flat step spanning its stations on the curvature diagram.
                                    startPoint = new Point2d(T.StartStation, ivp);
                                    endPoint = new Point2d(T.EndStation, ivp);

                                    try
                                    {
                                        // A tangent the profile rejects is skipped silently,
                                        // leaving a gap in the diagram while later records are
                                        // still drawn.
                                        m_RadiusProfile.Entities.AddFixedTangent(startPoint, endPoint);
                                    }
                                    catch (System.SystemException ex)
                                    {
                                    }


                                    double vp;

                                    // When recalculating, the speed comes from calcolaVP using the
                                    // arc radius, road class and calculation type, with an empty
                                    // position code. Otherwise it is read back through
                                    // calcolaDesignSpeed at the record's start station.
                                    if (RECALCULATEDS == true)
                                    {
                                        // RIALCOLA VELOCITA PROGETTO

                                        vp = calcolaVP(T3.Radius, this.ROAD_CLASS, tipoCalcolo, "");
                                    }
                                    else
                                    {
                                        vp = calcolaDesignSpeed(T3.StartStation);
                                    }


                                    // A speed of 0 or less draws nothing on the speed profile and
                                    // stores no design speed. calcolaStation also stays put, so
                                    // the next stored speed starts where the last accepted record
                                    // ended.
                                    if (vp > 0.0)
                                    {
                                        startPoint = new Point2d(T.StartStation, vp);
                                        endPoint = new Point2d(T.EndStation, vp);

                                        try
                                        {
                                            m_VpProfile.Entities.AddFixedTangent(startPoint, endPoint);
                                        }
                                        catch (System.SystemException ex)
                                        {
                                        }


                                        if (RECALCULATEDS == true)
                                        {

                                            // DA QUA I VALORI DI VELOCITà PROGETTO VENGONO SINCERATI CON IL PROFILO VP.
                                            try
                                            {
                                                m_Alignment.DesignSpeeds.Add(calcolaStation, vp);
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            calcolaStation = T.EndStation;
                                        }
                                    }
                                    // continue skips the spiral code after the switch, which only
                                    // spirals reach through break.
                                    continue;
                                case AlignmentSubEntityType.Line:

                                    myAlignmentSubEntity T5;
                                    T5 = T;


                                    // Lines are always plotted at zero curvature across their full
                                    // station range.
                                    startPoint = new Point2d(T.StartStation, 0.0);
                                    endPoint = new Point2d(T.EndStation, 0.0);
                                    try
                                    {
                                        m_RadiusProfile.Entities.AddFixedTangent(startPoint, endPoint);
                                    }
                                    catch (System.SystemException ex)
                                    {
                                    }

                                    if ((RECALCULATEDS == true))
                                    {
                                        // RIALCOLA VELOCITA PROGETTO


                                        var cf = "";
                                        // The position code passed to calcolaVP is "P" for the
                                        // first record and "U" for the last one in Sequenza. In
                                        // recalculation mode Sequenza holds no separators, so
                                        // these are the alignment's first and last pieces.
                                        if ((PLL == 0))
                                        {
                                            cf = "P";
                                        }
                                        else if ((PLL == sLen - 1))
                                        {
                                            cf = "U";
                                        }
                                        else
                                        {
                                            cf = "";
                                        }

                                        // Lines are passed a radius of 0.0, the same marker used
                                        // in their records.
                                        vp = calcolaVP(0.0, this.ROAD_CLASS, tipoCalcolo, cf);
                                    }
                                    else
                                    {
                                        // Without recalculation the existing design speed at the
                                        // line's start station is plotted, which is why lines were
                                        // cut at speed stations above.
                                        vp = calcolaDesignSpeed(T5.StartStation);
                                    }

                                    if (vp > 0.0)
                                    {
                                        startPoint = new Point2d(T.StartStation, vp);
                                        endPoint = new Point2d(T.EndStation, vp);

                                        try
                                        {
                                            // The speed profile gets a flat segment at height vp
                                            // over the line's stations, mirroring the arc case.
                                            m_VpProfile.Entities.AddFixedTangent(startPoint, endPoint);
                                        }
                                        catch (System.SystemException ex)
                                        {
                                        }

                                        if (RECALCULATEDS == true)
                                        {

                                            // DA QUA I VALORI DI VELOCITà PROGETTO VENGONO SINCERATI CON IL PROFILO VP.
                                            try
                                            {
                                                // Same storage rule as for arcs: the speed is keyed
                                                // to the previous record's end, then calcolaStation
                                                // moves to this line's end.
                                                m_Alignment.DesignSpeeds.Add(calcolaStation, vp);
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            calcolaStation = T.EndStation;
                                        }

                                        
                                    }

                                    continue;
                                // Only spirals leave the switch with break; other types reach
                                // default and are skipped without drawing.
                                case AlignmentSubEntityType.Spiral:
                                    break;
                                default:
                                    continue;
                            }


                            // Spirals draw only on the curvature profile; they add no speed
                            // segment or design speed, but still move calcolaStation to their end
                            // station.
                            myAlignmentSubEntity T4;
                            T4 = T;
                            var direction = T4.Direction;

                            var coeff1 = 1.0;
                            // A left-hand spiral plots below the axis and a right-hand spiral
                            // above, matching the clockwise-positive sign used for arcs.
                            if ((direction == SpiralDirectionType.DirectionLeft))
                            {
                                coeff1 = -1.0;
                            }

                            Point2d startPointR;
                            Point2d endPointR;

                            double ivp2;
                            if ((double.IsInfinity(T.RadiusIn) == false))
                            {
                                // The entry point is the scaled curvature of RadiusIn. With
                                // RadiusIn infinite and RadiusOut 500, magnitudo 1000 and a
                                // right-hand spiral, the tangent ramps from 0 at the start station
                                // to 2.0 at the end.
                                ivp2 = (1 / T4.RadiusIn * magnitudo) * coeff1;
                            }
                            else
                            {
                                ivp2 = 0.0;

                            }
                            startPointR = new Point2d(T.StartStation, ivp2);

                            // The exit point uses RadiusOut the same way, so the straight tangent
                            // between the two points links the curvature levels of the
                            // neighbouring pieces.
                            if ((double.IsInfinity(T.RadiusOut) == false))
                            {
                                ivp2 = (1 / T4.RadiusOut * magnitudo) * coeff1;
                            }
                            else
                            {
                                ivp2 = 0.0;

                            }
                            endPointR = new Point2d(T.EndStation, ivp2);

                            try
                            {
                                // A rejected spiral tangent is skipped silently like the others;
                                // the station bookkeeping after it runs either way.
                                m_RadiusProfile.Entities.AddFixedTangent(startPointR, endPointR);
                            }
                            catch (System.SystemException ex)
                            {
                            }

                            // DA QUA I VALORI DI VELOCITà PROGETTO VENGONO SINCERATI CON IL PROFILO VP.
                            calcolaStation = T.EndStation;
                        }
                    }

                    



                }
            }

            catch (System.SystemException ex)
            {
                // Convert.ToChar(10) ends the message with a line feed so later command-line
                // output starts on a new line.
                m_Editor.WriteMessage("Errore creazione diagramma Vp e Raggi (" + ex.Message + ")" + Convert.ToChar(10));
            }
        }






    }
}
