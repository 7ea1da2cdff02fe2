/*
 * Builds two Civil 3D profile diagrams along the alignment in m_Alignment: one plots signed
 * curvature (1/radius times magnitudo), the other plots design speed. It can also rebuild the
 * alignment's design speed table. It first finds or creates the two profiles by name and clears
 * them. It then walks the alignment entities from FirstEntity through EntityAfter, flattening each
 * arc, line and spiral sub-entity into an array of myAlignmentSubEntity records; when
 * RECALCULATEDS is false, arcs and lines are cut at existing design speed stations. A second pass
 * turns each record into fixed tangents on the profiles, using shared fields such as magnitudo,
 * ROAD_CLASS and the style names, inside the caller's top transaction.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using com = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using System.Collections.Generic;
using System.Windows.Forms;                         // folder dialog
using Autodesk.AutoCAD.GraphicsInterface;
using Rectangle = System.Drawing.Rectangle;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        /////////////////////////////////////////
        public void diagrammaVpRaggi()
        {
            // Exceptions outside the inner per-segment try blocks stop the whole build and are
            // reported by the catch at the end. Edits already made in the transaction are left for
            // the caller to commit or abort.
            try
            {
                // Uses the caller's top transaction, which stays open for the caller to commit.
                Transaction tr = m_TransactionManager.TopTransaction;
                {
                    ObjectIdCollection alignIds = m_CivilDoc.GetAlignmentIds();

                    // PROFILE_NAME is a shared field overwritten with the alignment name, so both
                    // profile names follow the current alignment; for example, alignment "A1"
                    // gives "A1 - raggi curvatura" and "A1 - velocità progetto".
                    PROFILE_NAME = m_Alignment.Name;

                    // ciclo i profili per vedere se ce n'è già uno associato
                    ObjectIdCollection oProfiles = m_Alignment.GetProfileIds();
                    // oProfile doubles as the found flag: it is reset to null after each profile
                    // whose name does not match and stays non-null only when the loop breaks on a
                    // match, so an alignment with no profiles also ends with null.
                    Profile oProfile = null;
                    ObjectId oIdProfile = ObjectId.Null;
                    foreach (ObjectId oId in oProfiles)
                    {
                        oProfile = tr.GetObject(oId, OpenMode.ForRead) as Profile;
                        // Matching is by exact name, so a profile with any other name is ignored
                        // and a new one is created beside it.
                        if (oProfile.Name == PROFILE_NAME + " - raggi curvatura")
                        {
                            oIdProfile = oId;
                            break;
                        }
                        oProfile = null;
                    }
                    // No match: a layout profile is created on the alignment's layer with the
                    // shared style and label set names, and its id replaces the null oIdProfile.
                    if (oProfile == null)
                    {
                        // creo il profilo dei raggi
                        string tmpLayer = m_Alignment.Layer;
                        oIdProfile = Profile.CreateByLayout(PROFILE_NAME + " - raggi curvatura", m_CivilDoc, m_Alignment.Name, tmpLayer, PROFILE_STYLE_NAME, PROFILE_LABELSET_NAME);
                    }
                    // Opened for write because its entities are rebuilt. Clearing them makes each
                    // run replace the previous diagram rather than stack new segments on top of
                    // it.
                    m_RadiusProfile = tr.GetObject(oIdProfile, OpenMode.ForWrite) as Profile;
                    m_RadiusProfile.Entities.Clear();

                    // ciclo i profili per vedere se ce n'è già uno associato
                    oProfiles = m_Alignment.GetProfileIds();
                    // Reset so that the result of the radius profile search cannot be read as a
                    // match in this second search.
                    oProfile = null;
                    ObjectId oProfileVp = ObjectId.Null;
                    foreach (ObjectId oId in oProfiles)
                    {
                        oProfile = tr.GetObject(oId, OpenMode.ForRead) as Profile;
                        // Same exact-name lookup, this time for the design speed profile.
                        if (oProfile.Name == PROFILE_NAME + " - velocità progetto")
                        {
                            oProfileVp = oId;
                            break;
                        }
                        oProfile = null;
                    }
                    if (oProfile == null)
                    {
                        // creo il profilo della velocità di progetto
                        string tmpLayer = m_Alignment.Layer;
                        oProfileVp = Profile.CreateByLayout(PROFILE_NAME + " - velocità progetto", m_CivilDoc, m_Alignment.Name, tmpLayer, PROFILE_STYLE_NAME, PROFILE_LABELSET_NAME);
                    }
                    // Cleared like the radius profile, so afterwards it holds only the tangents
                    // added in the drawing pass.
                    m_VpProfile = tr.GetObject(oProfileVp, OpenMode.ForWrite) as Profile;
                    m_VpProfile.Entities.Clear();

                    oProfiles = m_Alignment.GetProfileIds();

                    // FirstEntity is an entity id rather than a count; numEntity follows the
                    // entity chain from it and becomes -1 once LastEntity has been processed.
                    int numEntities = m_Alignment.Entities.FirstEntity;
                    int numEntity = numEntities;
                    // numProro is the next free index in alignmentProfiloRaggio. Each record is
                    // appended by resizing the array to numProro + 1, filling that slot, then
                    // incrementing.
                    int numProro = 0;
                    int numItems = 0;
                    int i = 0;
                    // Flat, ordered list of records that the drawing loop consumes. Records with
                    // both Radius and RadiusIn at -1.0 act as separators and produce no geometry.
                    myAlignmentSubEntity[] alignmentProfiloRaggio = new myAlignmentSubEntity[0];
                    // When recalculating, the existing design speeds are discarded because the
                    // drawing loop adds a fresh one for each arc or line. Otherwise they are kept
                    // and used to cut sub-entities.
                    if (RECALCULATEDS == true)
                    {
                        // rimuovo le designSpeed
                        while (m_Alignment.DesignSpeeds.Count > 0)
                        {
                            // remove the first object, and the subsequent youngers are redesignated at each iteration
                            // as esample 9->8, 10->9 ..dall'1 al 9 (indici 0,1,...,8) eliminati sempre il primo ottenendo
                            // un array sempre = 0 (count == 0)
                            m_Alignment.DesignSpeeds.Remove(0);
                        }
                    }
                    // Type of the previously recorded sub-entity. Starting at Spiral means the
                    // first line or arc gets no leading separator from the check at 187.
                    AlignmentSubEntityType subEntInfoPrecType = AlignmentSubEntityType.Spiral;
                    // ciclo le entities dell'asse
                    while (numEntity != -1)
                    {

                        AlignmentEntity alignmentEntity = m_Alignment.Entities.EntityAtId(numEntity);
                        int numSubEntities = alignmentEntity.SubEntityCount;
                        // An entity may hold several sub-entities. Each one is read through the
                        // entity's indexer and handled on its own.
                        for (int i1 = 0; i1 < numSubEntities; i1++)
                        {
                            // start/end station of entity
                            double ss, se;
                            // ss advances to each design speed station that cuts the sub-entity,
                            // so after the cutting loop it marks the start of the remaining piece;
                            // se stays at the sub-entity end.
                            ss = alignmentEntity[i1].StartStation;
                            se = alignmentEntity[i1].EndStation;
                            AlignmentSubEntity tmpSubEntInfo = alignmentEntity[i1];
                            bool btrovato = false;
                            // Keeping existing design speeds: arcs and lines are cut at every
                            // design speed station between ss and their end. Each piece then
                            // starts at a speed change and gets a single value from
                            // calcolaDesignSpeed at its start.
                            if (RECALCULATEDS == false)
                            {
                                // Spirals are never cut. They always fall through to the
                                // whole-sub-entity branch at 185.
                                if (tmpSubEntInfo.SubEntityType != AlignmentSubEntityType.Spiral)
                                {
                                    for (int i2 = 0; i2 < m_Alignment.DesignSpeeds.Count; i2++)
                                    {
                                        // The lower bound is the advanced ss, so after one cut
                                        // only stations at or after it match. For example, an arc
                                        // from 100 to 300 with a speed at 200 gives a record
                                        // 100–200, then a separator, then ss = 200, and finally
                                        // the record 200–300 at 263.
                                        if (ss <= m_Alignment.DesignSpeeds[i2].Station && tmpSubEntInfo.EndStation >= m_Alignment.DesignSpeeds[i2].Station)
                                        {
                                            btrovato = true;
                                            subEntInfoPrecType = AlignmentSubEntityType.Spiral;
                                            switch (tmpSubEntInfo.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    {
                                                        subEntInfoPrecType = AlignmentSubEntityType.Arc;
                                                        // The cast matches the type tested by the switch,
                                                        // giving access to Radius and Clockwise.
                                                        AlignmentSubEntityArc subEntTmp = (AlignmentSubEntityArc)tmpSubEntInfo;
                                                        try
                                                        {
                                                            // A piece is written only when the station lies
                                                            // strictly after ss. A station equal to ss, such as
                                                            // one exactly at the sub-entity start, adds only the
                                                            // separator below.
                                                            if (m_Alignment.DesignSpeeds[i2].Station > ss)
                                                            {
                                                                Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                                myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                                referenceMyAlignmentSubEntity.StartStation = ss;
                                                                referenceMyAlignmentSubEntity.EndStation = m_Alignment.DesignSpeeds[i2].Station;
                                                                referenceMyAlignmentSubEntity.Radius = subEntTmp.Radius;
                                                                referenceMyAlignmentSubEntity.Clockwise = subEntTmp.Clockwise;
                                                                referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Arc;
                                                                alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                                numProro++;
                                                            }
                                                        }
                                                        catch (System.SystemException) { }
                                                        // A separator is appended after every matched
                                                        // station, even when no piece came before it. The
                                                        // drawing pass skips it because both radius fields
                                                        // are -1.0.
                                                        Array.Resize(ref alignmentProfiloRaggio, numProro + 1);
                                                        alignmentProfiloRaggio[numProro].Radius = -1.0;
                                                        alignmentProfiloRaggio[numProro].RadiusIn = -1.0;
                                                        numProro++;
                                                    }
                                                    break;
                                                case AlignmentSubEntityType.Line:
                                                    {
                                                        subEntInfoPrecType = AlignmentSubEntityType.Line;
                                                        AlignmentSubEntityLine subEntTmp = (AlignmentSubEntityLine)tmpSubEntInfo;
                                                        try
                                                        {
                                                            if (m_Alignment.DesignSpeeds[i2].Station > ss)
                                                            {
                                                                Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                                myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                                referenceMyAlignmentSubEntity.StartStation = ss;
                                                                referenceMyAlignmentSubEntity.EndStation = m_Alignment.DesignSpeeds[i2].Station;
                                                                // Line pieces store Radius 0 and Clockwise true, so
                                                                // the drawing pass plots them at zero curvature with
                                                                // a positive sign.
                                                                referenceMyAlignmentSubEntity.Clockwise = true;
                                                                referenceMyAlignmentSubEntity.Radius = 0.0;
                                                                referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Line;
                                                                alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                                numProro++;
                                                            }
                                                        }
                                                        catch (System.SystemException) { }
                                                        Array.Resize(ref alignmentProfiloRaggio, numProro + 1);
                                                        alignmentProfiloRaggio[numProro].Radius = -1.0;
                                                        alignmentProfiloRaggio[numProro].RadiusIn = -1.0;
                                                        numProro++;
                                                    }
                                                    break;
                                            }
                                            // The next piece of this sub-entity starts at the
                                            // station just used.
                                            ss = m_Alignment.DesignSpeeds[i2].Station;
                                        }
                                    }
                                }

                                // No design speed station fell inside this sub-entity, which is
                                // always the case for spirals, so it is recorded as a whole.
                                if (btrovato == false)
                                {
                                    // Two lines or arcs in a row get a separator record between
                                    // them. After a spiral, or before the very first sub-entity,
                                    // no separator is added.
                                    if ((subEntInfoPrecType == AlignmentSubEntityType.Line || subEntInfoPrecType == AlignmentSubEntityType.Arc))
                                    {
                                        if (alignmentEntity[i1].SubEntityType == AlignmentSubEntityType.Line || alignmentEntity[i1].SubEntityType == AlignmentSubEntityType.Arc)
                                        {
                                            Array.Resize(ref alignmentProfiloRaggio, numProro + 1);
                                            alignmentProfiloRaggio[numProro].Radius = -1.0;
                                            alignmentProfiloRaggio[numProro].RadiusIn = -1.0;
                                            numProro++;
                                        }
                                    }
                                    // Whole-sub-entity records take their stations from the
                                    // sub-entity itself, not from ss and se, and each case updates
                                    // the previous-type marker.
                                    switch (tmpSubEntInfo.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            {
                                                subEntInfoPrecType = AlignmentSubEntityType.Arc;
                                                AlignmentSubEntityArc subEntTmp = (AlignmentSubEntityArc)tmpSubEntInfo;
                                                try
                                                {
                                                    Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                    myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                    referenceMyAlignmentSubEntity.StartStation = subEntTmp.StartStation;
                                                    referenceMyAlignmentSubEntity.EndStation = subEntTmp.EndStation;
                                                    referenceMyAlignmentSubEntity.Radius = subEntTmp.Radius;
                                                    referenceMyAlignmentSubEntity.Clockwise = subEntTmp.Clockwise;
                                                    referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Arc;
                                                    alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                    numProro++;
                                                }
                                                catch (System.SystemException) { }
                                            }
                                            break;
                                        case AlignmentSubEntityType.Line:
                                            {
                                                subEntInfoPrecType = AlignmentSubEntityType.Line;
                                                AlignmentSubEntityLine subEntTmp = (AlignmentSubEntityLine)tmpSubEntInfo;
                                                try
                                                {
                                                    Array.Resize(ref alignmentProfiloRaggio, numProro + 1);
                                                    myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                    referenceMyAlignmentSubEntity.StartStation = subEntTmp.StartStation;
                                                    referenceMyAlignmentSubEntity.EndStation = subEntTmp.EndStation;
                                                    referenceMyAlignmentSubEntity.Clockwise = true;
                                                    referenceMyAlignmentSubEntity.Radius = 0.0;
                                                    referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Line;
                                                    alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                    numProro++;
                                                }
                                                catch (System.SystemException) { }
                                            }
                                            break;
                                        case AlignmentSubEntityType.Spiral:
                                            {
                                                subEntInfoPrecType = AlignmentSubEntityType.Spiral;
                                                // Spiral records keep both end radii and the turning
                                                // direction. Radius is set to -1.0 because curvature
                                                // varies, and RadiusIn, which is not -1.0, keeps the
                                                // record from being mistaken for a separator at 413.
                                                AlignmentSubEntitySpiral subEntTmp = (AlignmentSubEntitySpiral)tmpSubEntInfo;
                                                try
                                                {
                                                    Array.Resize(ref alignmentProfiloRaggio, numProro + 1);
                                                    myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                    referenceMyAlignmentSubEntity.StartStation = subEntTmp.StartStation;
                                                    referenceMyAlignmentSubEntity.EndStation = subEntTmp.EndStation;
                                                    referenceMyAlignmentSubEntity.RadiusIn = subEntTmp.RadiusIn;
                                                    referenceMyAlignmentSubEntity.RadiusOut = subEntTmp.RadiusOut;
                                                    referenceMyAlignmentSubEntity.Direction = subEntTmp.Direction;
                                                    referenceMyAlignmentSubEntity.Radius = -1.0;
                                                    referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Spiral;
                                                    alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                    numProro++;
                                                }
                                                catch (System.SystemException) { }
                                            }
                                            break;
                                    }
                                }
                                else
                                {
                                    // Remaining piece from the last cut station to the sub-entity
                                    // end. It is skipped when the last station fell exactly at the
                                    // end, leaving ss equal to se.
                                    if (ss < se)
                                    {
                                        switch (tmpSubEntInfo.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                {
                                                    subEntInfoPrecType = AlignmentSubEntityType.Arc;
                                                    AlignmentSubEntityArc subEntTmp = (AlignmentSubEntityArc)tmpSubEntInfo;
                                                    try
                                                    {
                                                        Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                        myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                        referenceMyAlignmentSubEntity.StartStation = ss;
                                                        referenceMyAlignmentSubEntity.EndStation = se;
                                                        referenceMyAlignmentSubEntity.Radius = subEntTmp.Radius;
                                                        referenceMyAlignmentSubEntity.Clockwise = subEntTmp.Clockwise;
                                                        referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Arc;
                                                        alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                        numProro++;
                                                    }
                                                    catch (System.SystemException) { }
                                                }
                                                break;
                                            case AlignmentSubEntityType.Line:
                                                {
                                                    subEntInfoPrecType = AlignmentSubEntityType.Line;
                                                    AlignmentSubEntityLine subEntTmp = (AlignmentSubEntityLine)tmpSubEntInfo;
                                                    try
                                                    {
                                                        Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                        myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                        referenceMyAlignmentSubEntity.StartStation = ss;
                                                        referenceMyAlignmentSubEntity.EndStation = se;
                                                        referenceMyAlignmentSubEntity.Clockwise = true;
                                                        referenceMyAlignmentSubEntity.Radius = 0;
                                                        referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Line;
                                                        alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                        numProro++;
                                                    }
                                                    catch (System.SystemException) { }
                                                }
                                                break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Recalculating: every sub-entity is recorded whole, with no cuts
                                // and no separators, because the design speeds are rebuilt from
                                // these records. A zero-length sub-entity (ss equal to se) is left
                                // out.
                                subEntInfoPrecType = alignmentEntity[i1].SubEntityType;
                                if (ss < se)
                                {
                                    switch (tmpSubEntInfo.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            {
                                                subEntInfoPrecType = AlignmentSubEntityType.Arc;
                                                AlignmentSubEntityArc subEntTmp = (AlignmentSubEntityArc)tmpSubEntInfo;
                                                try
                                                {
                                                    Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                    myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                    referenceMyAlignmentSubEntity.StartStation = ss;
                                                    referenceMyAlignmentSubEntity.EndStation = se;
                                                    referenceMyAlignmentSubEntity.Radius = subEntTmp.Radius;
                                                    referenceMyAlignmentSubEntity.Clockwise = subEntTmp.Clockwise;
                                                    referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Arc;
                                                    alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                    numProro++;
                                                }
                                                catch (System.SystemException) { }
                                            }
                                            break;
                                        case AlignmentSubEntityType.Line:
                                            {
                                                subEntInfoPrecType = AlignmentSubEntityType.Line;
                                                AlignmentSubEntityLine subEntTmp = (AlignmentSubEntityLine)tmpSubEntInfo;
                                                try
                                                {
                                                    Array.Resize(ref alignmentProfiloRaggio, numProro + 1);

                                                    myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                    referenceMyAlignmentSubEntity.StartStation = ss;
                                                    referenceMyAlignmentSubEntity.EndStation = se;
                                                    referenceMyAlignmentSubEntity.Clockwise = true;
                                                    referenceMyAlignmentSubEntity.Radius = 0;
                                                    referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Line;
                                                    alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                    numProro++;
                                                }
                                                catch (System.SystemException) { }
                                            }
                                            break;
                                        case AlignmentSubEntityType.Spiral:
                                            {
                                                subEntInfoPrecType = AlignmentSubEntityType.Spiral;
                                                AlignmentSubEntitySpiral subEntTmp = (AlignmentSubEntitySpiral)tmpSubEntInfo;
                                                try
                                                {
                                                    Array.Resize(ref alignmentProfiloRaggio, numProro + 1);
                                                    myAlignmentSubEntity referenceMyAlignmentSubEntity = new myAlignmentSubEntity();
                                                    // Unlike arcs and lines in this branch, the spiral
                                                    // takes its stations from the cast sub-entity, so
                                                    // they match ss and se here.
                                                    referenceMyAlignmentSubEntity.StartStation = subEntTmp.StartStation;
                                                    referenceMyAlignmentSubEntity.EndStation = subEntTmp.EndStation;
                                                    referenceMyAlignmentSubEntity.RadiusIn = subEntTmp.RadiusIn;
                                                    referenceMyAlignmentSubEntity.RadiusOut = subEntTmp.RadiusOut;
                                                    referenceMyAlignmentSubEntity.Direction = subEntTmp.Direction;
                                                    referenceMyAlignmentSubEntity.Radius = -1.0;
                                                    referenceMyAlignmentSubEntity.AlignementType = AlignmentSubEntityType.Spiral;
                                                    alignmentProfiloRaggio[numProro] = referenceMyAlignmentSubEntity;
                                                    numProro++;
                                                }
                                                catch (System.SystemException) { }
                                            }
                                            break;
                                    }
                                }
                            }

                        }

                        // The walk stops after LastEntity. Otherwise EntityAfter gives the id of
                        // the next entity to read.
                        if (alignmentEntity.EntityId == m_Alignment.Entities.LastEntity)
                        {
                            numEntity = -1;
                        }
                        else
                        {
                            numEntity = alignmentEntity.EntityAfter;
                        }
                    }
                    // numItems counts every record, separators included.
                    numItems = alignmentProfiloRaggio.Length;

                    numEntities = m_Alignment.Entities.FirstEntity;
                    numEntity = numEntities;
                    numProro = 0;

                    // dVp holds the latest speed and ds the plotted curvature height. prevX is the
                    // station where the next design speed is added when recalculating; it starts
                    // at 0.0 and moves to the end of each drawn arc, line or spiral.
                    double dVp = -1.0;
                    double ds, prevX;
                    ds = 0.0;
                    prevX = 0.0;
                    int numInterval;
                    for (i = 0; i < numItems; i++)
                    {
                        myAlignmentSubEntity tmpStruct = alignmentProfiloRaggio[i];

                        Point2d p1, p2;

                        ProfileTangent profileTangent = null;
                        // numInterval acts as a sign here: +1 by default, and -1 for
                        // counterclockwise arcs or left-hand spirals. This puts curvature above or
                        // below zero depending on the turning direction.
                        numInterval = 1;
                        // Separator records, with both Radius and RadiusIn at -1.0, fail this test
                        // and draw nothing. Line records pass because their Radius is 0.
                        if (tmpStruct.Radius != -1.0 || tmpStruct.RadiusIn != -1.0)
                        {
                            switch (tmpStruct.AlignementType)
                            {
                                case AlignmentSubEntityType.Arc:
                                    {
                                        myAlignmentSubEntity tmpArc = tmpStruct;
                                        if (tmpArc.Clockwise == false)
                                            numInterval = -1;
                                        // drawing arc
                                        if (!Double.IsInfinity(tmpArc.Radius))
                                        {
                                            // Scaled signed curvature. For example, radius 500
                                            // with magnitudo 1000 gives 1 / 500 * 1000 = 2, or -2
                                            // for a counterclockwise arc; an infinite radius plots
                                            // at 0.
                                            ds = 1.0 / tmpArc.Radius * magnitudo * numInterval;
                                        }
                                        else
                                        {
                                            ds = 0.0;
                                        }

                                        p1 = new Point2d(tmpStruct.StartStation, ds);
                                        p2 = new Point2d(tmpStruct.EndStation, ds);
                                        try
                                        {
                                            // Draws a horizontal tangent at height ds across the
                                            // record's station range. A failure on one segment is
                                            // swallowed so the remaining segments are still drawn.
                                            profileTangent = m_RadiusProfile.Entities.AddFixedTangent(p1, p2);
                                        }
                                        catch (System.SystemException)
                                        { }

                                        // drawing VP
                                        if (RECALCULATEDS == true)
                                        {
                                            // When recalculating, the speed comes from the radius
                                            // and road class through calcolaVP. Otherwise it is
                                            // read at the record start through calcolaDesignSpeed,
                                            // which is why arcs and lines were cut at design speed
                                            // stations.
                                            dVp = calcolaVP(tmpArc.Radius, ROAD_CLASS);
                                        }
                                        else
                                        {
                                            dVp = calcolaDesignSpeed(tmpArc.StartStation);
                                        }
                                        // if zero= alignment line no project speed
                                        if (dVp > 0.0)
                                        {
                                            p1 = new Point2d(tmpStruct.StartStation, dVp);
                                            p2 = new Point2d(tmpStruct.EndStation, dVp);
                                            try
                                            {
                                                profileTangent = m_VpProfile.Entities.AddFixedTangent(p1, p2);
                                            }
                                            catch (System.SystemException)
                                            { }
                                            if (RECALCULATEDS == true)
                                            {
                                                // config design speed
                                                try
                                                {
                                                    // The new design speed is placed at prevX, the end
                                                    // of the previous arc, line or spiral (0.0 for the
                                                    // first one), and carries this record's speed. For
                                                    // example, a line from 0 to 120 followed by an arc
                                                    // from 120 to 300 adds speeds at 0 and at 120.
                                                    m_Alignment.DesignSpeeds.Add(prevX, dVp);
                                                }
                                                catch (System.SystemException)
                                                { }
                                                prevX = tmpStruct.EndStation;
                                            }
                                        }
                                    }
                                    break;
                                case AlignmentSubEntityType.Line:
                                    {
                                        myAlignmentSubEntity tmpLine = tmpStruct;
                                        // A line has zero curvature, so its radius profile tangent
                                        // runs along height 0.
                                        p1 = new Point2d(tmpStruct.StartStation, 0.0);
                                        p2 = new Point2d(tmpStruct.EndStation, 0.0);
                                        try
                                        {
                                            profileTangent = m_RadiusProfile.Entities.AddFixedTangent(p1, p2);
                                        }
                                        catch (System.SystemException)
                                        { }
                                        // drawing VP
                                        if (RECALCULATEDS == true)
                                        {
                                            // For a line, calcolaVP receives 0.0 as the radius.
                                            dVp = calcolaVP(0.0, ROAD_CLASS);
                                        }
                                        else
                                        {
                                            dVp = calcolaDesignSpeed(tmpLine.StartStation);
                                        }
                                        // if 0 = alignment line, no project speed
                                        if (dVp > 0.0)
                                        {
                                            p1 = new Point2d(tmpStruct.StartStation, dVp);
                                            p2 = new Point2d(tmpStruct.EndStation, dVp);
                                            try
                                            {
                                                profileTangent = m_VpProfile.Entities.AddFixedTangent(p1, p2);
                                            }
                                            catch (System.SystemException)
                                            { }
                                            if (RECALCULATEDS == true)
                                            {
                                                // config design speed
                                                try
                                                {
                                                    m_Alignment.DesignSpeeds.Add(prevX, dVp);
                                                }
                                                catch (System.SystemException)
                                                { }
                                                prevX = tmpStruct.EndStation;
                                            }
                                        }
                                    }
                                    break;
                                case AlignmentSubEntityType.Spiral:
                                    {
                                        myAlignmentSubEntity tmpClothoid = tmpStruct;
                                        // The sign for spirals comes from their direction, with
                                        // left-hand spirals plotted as negative values.
                                        if (tmpClothoid.Direction == SpiralDirectionType.DirectionLeft)
                                            numInterval = -1;
                                        // drawing clothoid
                                        if (!Double.IsInfinity(tmpClothoid.RadiusIn))
                                        {
                                            // Start and end heights are computed separately, so
                                            // the tangent runs straight from the scaled 1/RadiusIn
                                            // to 1/RadiusOut. For example, an infinite RadiusIn,
                                            // RadiusOut 400, magnitudo 1000 and a left-hand spiral
                                            // give heights 0 and -2.5.
                                            ds = 1.0 / tmpClothoid.RadiusIn * magnitudo * numInterval;
                                        }
                                        else
                                        {
                                            ds = 0.0;
                                        }
                                        p1 = new Point2d(tmpStruct.StartStation, ds);
                                        if (!Double.IsInfinity(tmpClothoid.RadiusOut))
                                        {
                                            ds = 1.0 / tmpClothoid.RadiusOut * magnitudo * numInterval;
                                        }
                                        else
                                        {
                                            ds = 0.0;
                                        }
                                        p2 = new Point2d(tmpStruct.EndStation, ds);
                                        try
                                        {
                                            profileTangent = m_RadiusProfile.Entities.AddFixedTangent(p1, p2);
                                        }
                                        catch (System.SystemException)
                                        { }
                                        // Spirals add no speed tangent and no design speed, but
                                        // prevX still moves to their end, so when recalculating
                                        // the next arc's or line's speed starts where the spiral
                                        // ends.
                                        prevX = tmpStruct.EndStation;
                                    }
                                    break;
                            }
                        }
                    }

                }
            }
            catch (System.SystemException ex)
            {
                // Reports the failure on the command line with the exception message, followed by
                // a line feed (character 10).
                m_Editor.WriteMessage("Errore creazione diagramma Vp e Raggi (" + ex.Message + ")" + Convert.ToChar(10));
            }
        }
    }
}
