/*
 * Builds a speed-versus-station diagram as a layout profile on the current alignment, and with
 * RECALCULATEDS set also writes that diagram back as the alignment's design speeds. It finds the
 * profile by name or creates it, opens it into the field m_SpeedProfile, clears it and fills it
 * inside the caller's top transaction. In the recalculating path it walks every sub-entity of the
 * alignment, skips spirals, and keeps each line or arc as a constant-speed piece in a growing
 * array. Each piece is shortened wherever a slower neighbour is closer than the distance needed to
 * change speed. It then draws each stored piece as a flat tangent, joins consecutive drawn pieces
 * through disegnaTransizione, adds a lead-in and a trailing fill, and replaces the alignment's
 * knobs with the profile's values. Without recalculation it only joins the existing knobs with
 * tangents.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;

using Autodesk.Aec.ApplicationServices;
using Autodesk.Aec.DatabaseServices;
using Autodesk.Aec.Geometry;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.Aec.Publishing.AJT;
using Autodesk.Aec.Publishing.Jobs;

using Autodesk.AutoCAD;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Interop;
using Autodesk.AutoCAD.Interop.Common;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

using CivSurface = Autodesk.Civil.DatabaseServices.TinSurface;

using AscSurface = Autodesk.AutoCAD.DatabaseServices.Surface;


namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        /// <summary>
        /// Builds the design-speed diagram as a profile named after the alignment with the suffix "
        /// - velocità", and with RECALCULATEDS set it writes the diagram back as the alignment's
        /// design speeds. Any SystemException is written to the command line, so a failure leaves
        /// the profile in whatever state it reached.
        /// </summary>
        public void diagrammaVel()
        {
            // profileV is only used to decide whether a profile must be created. The profile that
            // is actually filled is reopened from profileVId into the field m_SpeedProfile, so it
            // stays reachable after this method returns.
            Autodesk.Civil.DatabaseServices.Profile profileV = null;
            // profileVId ends up holding one of two things: the id of the profile matched by name,
            // or the id returned by CreateByLayout. It is the only link between the search and the
            // later reopen.
            ObjectId profileVId = ObjectId.Null;


            //la crea se non è già presente



            try
            {
                // No transaction is started, committed or aborted here. Every object is opened
                // through the caller's top transaction, so the caller must have one open and
                // decides whether the changes are kept. With none open, TopTransaction is null and
                // the first GetObject throws a NullReferenceException, which the outer catch
                // reports because it derives from SystemException.
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    // The profile name is taken from the alignment's name, so renaming the
                    // alignment creates a new speed profile on the next run.
                    PROFILE_NAME = m_Alignment.Name;
                    // PROFILE_NAME is a class field, so after this call it holds the alignment
                    // name for any other member that reads it. The ids come back in whatever order
                    // GetProfileIds gives, and if two profiles share the target name, the first
                    // one met is used.
                    ObjectIdCollection objCollection = m_Alignment.GetProfileIds();

                    foreach (ObjectId oId in objCollection)
                    {
                        // Each profile is opened for write because the matching one is used for
                        // writing straight away.
                        profileV = trans.GetObject(oId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;

                        // Only the exact name match counts. A profile with any other suffix or
                        // spelling is ignored and a new one is created.
                        if (profileV.Name == PROFILE_NAME + " - velocità")
                        {
                            // profileVId is set only on a match. Without one it keeps
                            // ObjectId.Null until CreateByLayout fills it below.
                            profileVId = oId;
                            break;
                        }
                        else
                        {
                            // profileV is reset on every mismatch, so after the loop it is
                            // non-null only when a match was found. An alignment with no profiles
                            // also leaves it null.
                            profileV = null;
                        }
                    }

                    // A new layout profile goes on the alignment's layer with the configured style
                    // and label set.
                    if (profileV == null)
                    {
                        // The layer is read from the alignment each time a profile is created, so
                        // a new speed profile goes on whatever layer the alignment is on at that
                        // moment.
                        string layer = m_Alignment.Layer;
                        // CreateByLayout receives the profile name, the Civil document, the
                        // alignment name, the layer, the style name and the label-set name, in
                        // that order. It returns the new id directly, which is why the create path
                        // needs no GetObject before the reopen below. Any SystemException it
                        // raises ends the whole method through the outer catch, before anything is
                        // drawn.
                        profileVId = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - velocità", m_CivilDoc, m_Alignment.Name, layer, PROFILE_STYLE_NAME, PROFILE_LABELSET_NAME);
                    }

                    // Both paths meet here. Found or just created, the profile is opened for write
                    // and kept in m_SpeedProfile, and every later AddFixedTangent call in this
                    // method writes to it. The as cast gives null if the id does not refer to a
                    // Profile.
                    m_SpeedProfile = trans.GetObject(profileVId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;

                    // The profile is emptied first so that each run rebuilds the diagram from
                    // scratch rather than adding to an earlier one.
                    m_SpeedProfile.Entities.Clear();
                    // The three assignments run in order inside this try, so a throw on a later
                    // one leaves the earlier ones applied. The message is written and execution
                    // goes on to the drawing step.
                    try
                    {
                        // The design-check settings are optional. If they fail, only a message is
                        // written and the diagram is still built.
                        m_SpeedProfile.DesignSpeedBased = true;
                        // DesignCheckSetName reuses PROFILE_STYLE_NAME, the same string passed to
                        // CreateByLayout as the profile style. The design check set linked here is
                        // therefore the one that has that name.
                        m_SpeedProfile.DesignCheckSetName = PROFILE_STYLE_NAME;
                        // If assigning the set name throws, this line is never reached, so the
                        // check set is never switched on without its name having been set first.
                        m_SpeedProfile.UseDesignCheckSet = true;
                    }
                    catch (SystemException ex)
                    {
                        //Se non ci riesce pazienza
                        m_Editor.WriteMessage("Errore assegnazione Design Check (" + ex.Message + ")" + Convert.ToChar(10));
                    }



                    // This branch derives speeds from the geometry, builds the diagram and then
                    // replaces the alignment's design speeds. The else branch only draws the
                    // design speeds that are already there.
                    if (RECALCULATEDS)
                    {

                        // Entities are walked from FirstEntity through EntityAfter until
                        // LastEntity has been handled. The index -1 ends the walk.
                        int aIndex = m_Alignment.Entities.FirstEntity;
                        // aTrackerIndex starts at the first entity's id and is advanced at the
                        // bottom of the while loop. Ids are used rather than positions because the
                        // collection is walked through EntityAfter links.
                        int aTrackerIndex = aIndex;
                        // mySE is both the number of filled slots and the index where the next
                        // piece is written. Each store resizes mySubEnt to mySE + 1, fills slot
                        // mySE and then increments it. If anything throws after a resize, mySE is
                        // not advanced, so the next store reuses that slot.
                        int mySE = 0;
                        // myCntSE is set only once collection has finished, and it bounds the
                        // drawing loop to the slots that exist at that point.
                        int myCntSE = 0;

                        // Array.Resize allocates a new array and copies the old entries each time
                        // it grows the array. The array is never shrunk, so every slot created
                        // during collection is still there when drawing starts.
                        myAlignmentSubEntity[] mySubEnt = new myAlignmentSubEntity[0];
                        AlignmentSubEntity subEnt = null;

                        // myPSubEnt and myNSubEnt receive the arrays returned by
                        // recuperaPreviousSubEnt and recuperaNextSubEnt. Each call replaces the
                        // previous array, so the neighbour lists of different pieces are never
                        // merged.
                        myAlignmentSubEntity[] myPSubEnt = new myAlignmentSubEntity[0];
                        myAlignmentSubEntity[] myNSubEnt = new myAlignmentSubEntity[0];
                        // firstSubEnt and lastSubEnt are taken from every sub-entity, spirals
                        // included, so they mark where the alignment geometry really starts and
                        // ends. The lead-in and trailing fills measure from them after drawing. If
                        // the alignment has no sub-entities they stay null.
                        AlignmentSubEntity firstSubEnt = null;
                        AlignmentSubEntity lastSubEnt = null;
                        // -1 means "no limit found" for these station bounds, because valid
                        // stations are compared against it.
                        double SE_St_Pr = -1;
                        // The _Pr bounds hold the latest allowed start that slower previous
                        // elements force. The _Nx bounds hold the earliest allowed end that slower
                        // following elements force. SE_St_* applies to the knob-split pieces and
                        // SE_End_* to the remainder after the last knob.
                        double SE_St_Nx = -1;
                        // SE_End_Pr and SE_End_Nx are reset only when a remainder piece is
                        // processed, so their values are only meaningful within that step.
                        double SE_End_Pr = -1;
                        double SE_End_Nx = -1;
                        // curDesingSp holds the speed of the piece being examined. It is
                        // recomputed before each neighbour loop, so a value left from an earlier
                        // piece never enters a comparison.
                        double curDesingSp = -1;

                        // Only written, never read, in this method.
                        AlignmentSubEntityType lastSETYPE = AlignmentSubEntityType.Spiral;


                        // Every pass of this loop appends to mySubEnt. The array grows by one slot
                        // per accepted element, and mySE is the next free index.
                        while (aTrackerIndex != -1)
                        {
                            // EntityAtId looks an entity up by its id, not by its position, and
                            // that id comes from FirstEntity or from the previous entity's
                            // EntityAfter.
                            AlignmentEntity aEnt = m_Alignment.Entities.EntityAtId(aTrackerIndex);
                            // An entity may hold more than one sub-entity. Each is read through
                            // the indexer aEnt[i] and handled separately, in index order.
                            int numSubEnts = aEnt.SubEntityCount;
                            for (int i = 0; i < numSubEnts; i++)
                            {
                                // subEnt is declared outside the walk. Only firstSubEnt and
                                // lastSubEnt, which are taken from it, are read after collection
                                // ends.
                                subEnt = aEnt[i];

                                // The first and last sub-entities of the whole alignment are kept
                                // so that the stretches before the first and after the last drawn
                                // element can be filled later.
                                if (firstSubEnt == null) firstSubEnt = subEnt;
                                lastSubEnt = subEnt;

                                // Spirals are never copied into mySubEnt. The gaps they leave are
                                // where acceleration and braking transitions are drawn.
                                if (subEnt.SubEntityType != AlignmentSubEntityType.Spiral)
                                {
                                    //cerco se c'è una manopola di velocità in questa entità.
                                    double thisStation = aEnt[i].StartStation;
                                    // thisStation is a local copy that the knob loop moves forward
                                    // one knob at a time, while aEnt[i].StartStation keeps the
                                    // element's true start for the paths that do not split.
                                    double thisEndStation = aEnt[i].EndStation;

                                    // thisAE refers to the same sub-entity as aEnt[i]. Its
                                    // SubEntityType decides whether the knob-split pieces are
                                    // built as arcs or lines.
                                    AlignmentSubEntity thisAE = aEnt[i];


                                    // With no recalculation, speeds come from the existing
                                    // design-speed knobs through calcolaDesignSpeed rather than
                                    // from the radius.
                                    if (RECALCULATEDS == false)
                                    {

                                        //ma se ci sono delle manopole prima di trovare la transizione no

                                        bool isTransFirst = false;
                                        // A knob counts when its station lies within the element,
                                        // ends included.
                                        for (int isTFIdx = 0; isTFIdx <= m_Alignment.DesignSpeeds.Count - 1; isTFIdx++)
                                        {
                                            // When a knob falls inside this element, the element
                                            // is split at the knob. The part before it is handled
                                            // here, and the part after it is handled by the postSE
                                            // branch.
                                            if (thisStation <= m_Alignment.DesignSpeeds[isTFIdx].Station && thisEndStation >= m_Alignment.DesignSpeeds[isTFIdx].Station)
                                            {
                                                //ho trovato una manopola in un elemento prima di una transizione
                                                isTransFirst = true;

                                                //mi vado a prendere le caratteristiche di raggio e direzione fino alla relativa manopola
                                                //la manopola mi crea una nuova transizione.
                                                myAlignmentSubEntity preSE = new myAlignmentSubEntity();
                                                // Radius -1 marks preSE as "not filled". It stays so
                                                // for spirals, or when the knob sits exactly on the
                                                // element start, and then nothing further is done
                                                // for this knob.
                                                preSE.Radius = -1;
                                                preSE.RadiusIn = -1;
                                                preSE.StartStation = 0;
                                                preSE.EndStation = 0;

                                                // Spiral is only a default. When a piece is built,
                                                // the switch replaces preSE with a line or arc piece
                                                // carrying the real type, and otherwise it keeps
                                                // this default with radius -1.
                                                preSE.AlignementType = AlignmentSubEntityType.Spiral;
                                                preSE.Clockwise = true;
                                                // The switch only builds the piece from thisStation
                                                // up to the knob. Bounds and storing follow after
                                                // it. Example: an element from 100 to 500 with knobs
                                                // at 200 and 350, listed in that order, gives pieces
                                                // 100–200 and 200–350 here and a remainder 350–500
                                                // in the postSE branch. The pieces join up only when
                                                // the collection lists knobs by increasing station.
                                                switch (thisAE.SubEntityType)
                                                {
                                                    case AlignmentSubEntityType.Arc:

                                                        lastSETYPE = AlignmentSubEntityType.Arc;

                                                        // The cast matches the case label, so Radius and
                                                        // Clockwise can be read from the arc for the piece.
                                                        AlignmentSubEntityArc thisArc = (AlignmentSubEntityArc)thisAE;

                                                        try
                                                        {
                                                            //posso avere una manopola che coincide con l'inizio della spirale
                                                            //questo mi ucciderebbe il codice
                                                            if (m_Alignment.DesignSpeeds[isTFIdx].Station > thisStation)
                                                            {
                                                                Array.Resize(ref mySubEnt, mySE + 1);
                                                                myAlignmentSubEntity thisArSE = new myAlignmentSubEntity();
                                                                thisArSE.StartStation = thisStation;
                                                                thisArSE.EndStation = m_Alignment.DesignSpeeds[isTFIdx].Station;
                                                                AlignmentSubEntityArc newSE = thisArc;
                                                                // Arc pieces keep their real radius and direction.
                                                                // Line pieces always get radius 0 and clockwise
                                                                // true.
                                                                thisArSE.Radius = newSE.Radius;
                                                                thisArSE.Clockwise = newSE.Clockwise;

                                                                // The piece is tagged Arc explicitly, because the
                                                                // storing code below picks radius 0 or the arc
                                                                // radius from AlignementType alone.
                                                                thisArSE.AlignementType = AlignmentSubEntityType.Arc;
                                                                //la mia spirale pre-transiione da il radio dell'elemento
                                                                //i miei elementi direzionali hanno sempre radio 0

                                                                preSE = thisArSE;
                                                            }
                                                        }
                                                        catch (SystemException) { /*pff pazienza*/ }

                                                        break;
                                                    case AlignmentSubEntityType.Line:
                                                        lastSETYPE = AlignmentSubEntityType.Line;
                                                        AlignmentSubEntityLine thisLine = (AlignmentSubEntityLine)thisAE;

                                                        try
                                                        {
                                                            //posso avere una manopola che coincide con l'inizio della spirale
                                                            //questo mi ucciderebbe il codice
                                                            if (m_Alignment.DesignSpeeds[isTFIdx].Station > thisStation)
                                                            {
                                                                Array.Resize(ref mySubEnt, mySE + 1);
                                                                myAlignmentSubEntity thisLiSE = new myAlignmentSubEntity();
                                                                thisLiSE.StartStation = thisStation;
                                                                thisLiSE.EndStation = m_Alignment.DesignSpeeds[isTFIdx].Station;
                                                                AlignmentSubEntityLine newSE = thisLine;
                                                                thisLiSE.Clockwise = true;
                                                                // Line pieces always carry radius 0. That is also
                                                                // the value calcolaVP receives for a straight in the
                                                                // recalculating path, and the storing code copies it
                                                                // unchanged.
                                                                thisLiSE.Radius = 0;
                                                                thisLiSE.AlignementType = AlignmentSubEntityType.Line;
                                                                //la mia spirale pre-transiione da il radio dell'elemento
                                                                //i miei elementi direzionali hanno sempre radio 0

                                                                preSE = thisLiSE;
                                                            }
                                                        }
                                                        catch (SystemException) { /*pff pazienza*/ }
                                                        break;
                                                    // A spiral cannot reach this switch, because spirals
                                                    // are filtered out before the knob loop. The case
                                                    // leaves preSE unfilled, so nothing is stored for
                                                    // it.
                                                    case AlignmentSubEntityType.Spiral:
                                                        break;
                                                    default:
                                                        break;
                                                }

                                                // The next piece of this element starts at this
                                                // knob.
                                                thisStation = m_Alignment.DesignSpeeds[isTFIdx].Station;

                                                // The bounds are reset for each knob so that limits
                                                // from an earlier knob don't carry over.
                                                SE_St_Pr = -1;
                                                SE_St_Nx = -1;
                                                if (preSE.Radius != -1)
                                                {
                                                    //cerco dei successivi
                                                    myNSubEnt = recuperaNextSubEnt(preSE.StartStation, preSE.EndStation, RECALCULATEDS);
                                                    // recuperaNextSubEnt receives the piece's own start
                                                    // and end rather than the element's. The gap to each
                                                    // entry it returns is then measured from the
                                                    // knob-split end.
                                                    if (myNSubEnt.Length > 0)
                                                    {
                                                        double curRadNext = 0;
                                                        if (thisAE.SubEntityType == AlignmentSubEntityType.Line)
                                                        {
                                                            curRadNext = 0;
                                                        }
                                                        else if (thisAE.SubEntityType == AlignmentSubEntityType.Arc)
                                                        {
                                                            curRadNext = preSE.Radius;
                                                        }


                                                        // The element's own speed is read at its midpoint,
                                                        // so a knob inside the element does not bias it
                                                        // toward one end.
                                                        curDesingSp = calcolaDesignSpeed((preSE.StartStation + preSE.EndStation) / 2);


                                                        // Every returned entry is checked, not just the
                                                        // first slower one. A farther element that is much
                                                        // slower can still need an earlier end than a
                                                        // nearby, slightly slower one, and Math.Min below
                                                        // keeps whichever is earliest.
                                                        for (int curNxt = 0; curNxt < myNSubEnt.Length; curNxt++)
                                                        {
                                                            myAlignmentSubEntity myNSEEnt = myNSubEnt[curNxt];

                                                            curRadNext = 0;
                                                            if (myNSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                            {
                                                                curRadNext = 0;
                                                            }
                                                            else if (myNSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                            {
                                                                curRadNext = myNSEEnt.Radius;
                                                            }

                                                            // Each neighbour's speed is also read at its
                                                            // midpoint, so both sides of the comparison are
                                                            // measured the same way.
                                                            double nxtDesingSp = calcolaDesignSpeed((myNSEEnt.StartStation + myNSEEnt.EndStation) / 2);
                                                            // Only a slower following element needs braking
                                                            // room. Faster ones impose nothing here.
                                                            if (nxtDesingSp < curDesingSp) //la successiva è più piccola
                                                            {
                                                                double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, curDesingSp, nxtDesingSp);
                                                                // The distance needed to change speed is |v1² − v2²|
                                                                // / (2·ACCELERATION). For example, 100 and 60 with
                                                                // ACCELERATION 0.8 give 40·160/2/0.8 = 4000.
                                                                double VpFunction = Math.Abs((curDesingSp - nxtDesingSp) * (curDesingSp + (nxtDesingSp)) / 2 / (ACCELERATION));

                                                                // This is the free gap between the end of this
                                                                // element and the start of the slower one.
                                                                double distNElem = myNSEEnt.StartStation - preSE.EndStation;


                                                                // If the gap is too short, this element's
                                                                // constant-speed stretch must end early, at Vp
                                                                // before the next element starts. Math.Min keeps the
                                                                // earliest of these limits over all following
                                                                // elements.
                                                                if (VpFunction > distNElem)
                                                                {
                                                                    // -1 is the unset marker. The first qualifying
                                                                    // neighbour sets the bound directly, and later ones
                                                                    // can only move it earlier.
                                                                    if (SE_St_Nx == -1)
                                                                    {
                                                                        // Example: this piece ends at 3000 and a slower
                                                                        // piece starts at 5000, with Vp 4000. The gap of
                                                                        // 2000 is shorter, so SE_St_Nx = 5000 − 4000 = 1000.
                                                                        // That can lie before the piece's own start, and
                                                                        // then the piece is dropped when it is stored.
                                                                        SE_St_Nx = myNSEEnt.StartStation - VpFunction;
                                                                    }
                                                                    else
                                                                    {
                                                                        // Several slower followers can each ask for an
                                                                        // earlier end. The strictest one wins.
                                                                        SE_St_Nx = Math.Min(myNSEEnt.StartStation - VpFunction, SE_St_Nx);
                                                                    }


                                                                }
                                                            }
                                                        }
                                                    }

                                                    //mi cerco eventuali altri elementi precedenti
                                                    myPSubEnt = recuperaPreviousSubEnt(preSE.StartStation, preSE.EndStation, RECALCULATEDS);

                                                    // The previous-side search mirrors the next-side one
                                                    // and fills SE_St_Pr. The two bounds are
                                                    // independent, and both are applied together when
                                                    // the piece is stored.
                                                    if (myPSubEnt.Length > 0)
                                                    {
                                                        double curRads = 0;
                                                        if (preSE.AlignementType == AlignmentSubEntityType.Line)
                                                        {
                                                            curRads = 0;
                                                        }
                                                        else if (preSE.AlignementType == AlignmentSubEntityType.Arc)
                                                        {
                                                            curRads = preSE.Radius;
                                                        }

                                                        // curDesingSp is read again at the same midpoint, so
                                                        // both neighbour checks compare against the same
                                                        // speed for this piece.
                                                        curDesingSp = calcolaDesignSpeed((preSE.StartStation + preSE.EndStation) / 2);

                                                        for (int curPrev = 0; curPrev < myPSubEnt.Length; curPrev++)
                                                        {
                                                            myAlignmentSubEntity myPSEEnt = myPSubEnt[curPrev];

                                                            curRads = 0;
                                                            if (myPSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                            {
                                                                curRads = 0;
                                                            }
                                                            else if (myPSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                            {
                                                                curRads = myPSEEnt.Radius;
                                                            }

                                                            double prevDesignSp = calcolaDesignSpeed((myPSEEnt.StartStation + myPSEEnt.EndStation) / 2);
                                                            // This mirrors the check above for a slower
                                                            // preceding element. Here the constant-speed stretch
                                                            // must start Vp after that element ends, and
                                                            // Math.Max keeps the latest start.
                                                            if (prevDesignSp < curDesingSp) //la precedente è più piccola
                                                            {
                                                                double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevDesignSp, curDesingSp);
                                                                double VpFunction = Math.Abs((prevDesignSp - curDesingSp) * (prevDesignSp + (curDesingSp)) / 2 / (ACCELERATION));

                                                                // The gap is measured from the end of the preceding
                                                                // element to the start of this one.
                                                                double distNElem = preSE.StartStation - myPSEEnt.EndStation;


                                                                // Example: a previous element at 50 ends at 1000 and
                                                                // this piece at 70 starts at 1200, with ACCELERATION
                                                                // 0.8. Then Vp = 20·120/2/0.8 = 1500. The gap of 200
                                                                // is shorter, so SE_St_Pr = 1000 + 1500 = 2500.
                                                                if (VpFunction > distNElem)
                                                                {
                                                                    if (SE_St_Pr == -1)
                                                                    {
                                                                        SE_St_Pr = myPSEEnt.EndStation + VpFunction;
                                                                    }
                                                                    else
                                                                    {
                                                                        SE_St_Pr = Math.Max(myPSEEnt.EndStation + VpFunction, SE_St_Pr);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    // When either bound moved, only the shortened
                                                    // stretch is stored.
                                                    if (SE_St_Pr != -1 || SE_St_Nx != -1)
                                                    {
                                                        // The bounds are applied the same way in both
                                                        // branches. Only the stored shape differs: radius 0
                                                        // and clockwise true for a line, or the arc's radius
                                                        // and direction taken from preSE.
                                                        if (preSE.AlignementType == AlignmentSubEntityType.Line)
                                                        {
                                                            double st_Start;
                                                            double st_End;


                                                            // Each end falls back to the piece's own station
                                                            // when its bound was not set. A piece limited on one
                                                            // side only keeps its other end.
                                                            if (SE_St_Pr != -1)
                                                            {
                                                                st_Start = SE_St_Pr;
                                                            }
                                                            else
                                                            {
                                                                st_Start = preSE.StartStation;
                                                            }

                                                            if (SE_St_Nx != -1)
                                                            {
                                                                st_End = SE_St_Nx;
                                                            }
                                                            else
                                                            {
                                                                st_End = preSE.EndStation;
                                                            }
                                                            try
                                                            {
                                                                // If the braking and acceleration limits overlap,
                                                                // start is not before end and no constant-speed
                                                                // stretch is stored for this piece.
                                                                if (st_End > st_Start)
                                                                {
                                                                    try
                                                                    {
                                                                        // The resize and the store share an empty catch. A
                                                                        // throw drops just this piece, and the enlarged slot
                                                                        // keeps its default content until the next store
                                                                        // writes over it.
                                                                        Array.Resize(ref mySubEnt, mySE + 1);
                                                                        myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                                        thisARSE.StartStation = st_Start;
                                                                        thisARSE.EndStation = st_End;
                                                                        thisARSE.Radius = 0;
                                                                        thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                                        thisARSE.Clockwise = true;
                                                                        mySubEnt[mySE] = thisARSE;
                                                                        mySE += 1;

                                                                    }
                                                                    catch (SystemException)
                                                                    {

                                                                    }

                                                                }
                                                            }
                                                            catch (SystemException)
                                                            {
                                                                //coincidono
                                                            }
                                                        }
                                                        else
                                                        {
                                                            double st_Start;
                                                            double st_End;


                                                            if (SE_St_Pr != -1)
                                                            {
                                                                st_Start = SE_St_Pr;
                                                            }
                                                            else
                                                            {
                                                                st_Start = preSE.StartStation;
                                                            }

                                                            if (SE_St_Nx != -1)
                                                            {
                                                                st_End = SE_St_Nx;
                                                            }
                                                            else
                                                            {
                                                                st_End = preSE.EndStation;
                                                            }

                                                            // A piece whose bounds have crossed, for example a
                                                            // start pushed to 2500 and an end pulled back to
                                                            // 1000, fails this test and leaves mySubEnt
                                                            // unchanged.
                                                            if (st_End > st_Start)
                                                            {
                                                                try
                                                                {
                                                                    Array.Resize(ref mySubEnt, mySE + 1);
                                                                    myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                                    thisARSE.StartStation = st_Start;
                                                                    thisARSE.EndStation = st_End;
                                                                    // For an arc piece, preSE's Radius and Clockwise
                                                                    // were copied from the alignment arc in the switch
                                                                    // above, so the stored piece keeps the arc's
                                                                    // geometry.
                                                                    thisARSE.Radius = preSE.Radius;
                                                                    thisARSE.Clockwise = preSE.Clockwise;

                                                                    thisARSE.AlignementType = AlignmentSubEntityType.Arc;

                                                                    mySubEnt[mySE] = thisARSE;
                                                                    mySE += 1;

                                                                }
                                                                catch (SystemException)
                                                                {

                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        //non va bene per nessuno
                                                        if (preSE.AlignementType == AlignmentSubEntityType.Line)
                                                        {
                                                            // With neither bound set, the piece is stored at
                                                            // full length, because no slower neighbour is close
                                                            // enough to need room for a speed change.
                                                            try
                                                            {
                                                                Array.Resize(ref mySubEnt, mySE + 1);
                                                                myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                                thisARSE.StartStation = preSE.StartStation;
                                                                thisARSE.EndStation = preSE.EndStation;
                                                                thisARSE.Clockwise = true;
                                                                thisARSE.Radius = 0;
                                                                thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                                mySubEnt[mySE] = thisARSE;
                                                                mySE += 1;
                                                            }
                                                            catch (SystemException) { }
                                                        }
                                                        else
                                                        {
                                                            try
                                                            {
                                                                Array.Resize(ref mySubEnt, mySE + 1);
                                                                myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                                thisARSE.StartStation = preSE.StartStation;
                                                                thisARSE.EndStation = preSE.EndStation;
                                                                thisARSE.Radius = preSE.Radius;
                                                                thisARSE.Clockwise = preSE.Clockwise;

                                                                thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                                mySubEnt[mySE] = thisARSE;
                                                                mySE += 1;
                                                            }
                                                            catch (SystemException) { }
                                                        }
                                                    }
                                                }
                                            }
                                        }

                                        //se invece non trovo manopole precedenti alla transizione
                                        if (isTransFirst == false)
                                        {
                                            //copio le caratteristiche dell'elemento fino alla manopola.

                                            double SE_St = -1;
                                            // SE_St and SE_End are declared inside the element's
                                            // scope, so each element that is not split starts with
                                            // no bounds.
                                            double SE_End = -1;

                                            // Neighbours are looked up from the element's own
                                            // start and end stations.
                                            myNSubEnt = recuperaNextSubEnt(aEnt[i].StartStation, aEnt[i].EndStation, RECALCULATEDS);
                                            // This path runs only when no knob fell inside the
                                            // element. The element is then treated as one piece
                                            // from its StartStation to its EndStation.
                                            if (myNSubEnt.Length > 0)
                                            {
                                                double curRadNext = 0;
                                                if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                                {
                                                    AlignmentSubEntityLine Line = (AlignmentSubEntityLine)aEnt[i];
                                                    curRadNext = 0;
                                                }
                                                else if (aEnt[i].SubEntityType == AlignmentSubEntityType.Arc)
                                                {
                                                    AlignmentSubEntityArc Arc = (AlignmentSubEntityArc)aEnt[i];
                                                    curRadNext = Arc.Radius;
                                                }

                                                // The speed is read at the element midpoint. For
                                                // example, an element from 1000 to 1600 is read at
                                                // 1300.
                                                curDesingSp = calcolaDesignSpeed((aEnt[i].StartStation + aEnt[i].EndStation) / 2);

                                                for (int curNxt = 0; curNxt < myNSubEnt.Length; curNxt++)
                                                {
                                                    myAlignmentSubEntity myNSEEnt = myNSubEnt[curNxt];

                                                    curRadNext = 0;
                                                    if (myNSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        curRadNext = 0;
                                                    }
                                                    else if (myNSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                    {
                                                        curRadNext = myNSEEnt.Radius;
                                                    }

                                                    double nxtDesingSp = calcolaDesignSpeed((myNSEEnt.StartStation + myNSEEnt.EndStation) / 2);
                                                    if (nxtDesingSp < curDesingSp) //la successiva è più piccola
                                                    {
                                                        double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, curDesingSp, nxtDesingSp);
                                                        double VpFunction = Math.Abs((curDesingSp - nxtDesingSp) * (curDesingSp + (nxtDesingSp)) / 2 / (ACCELERATION));

                                                        // As above, the constant-speed end is pulled back to
                                                        // Vp before the slower next element, when the gap is
                                                        // shorter than Vp.
                                                        double distNElem = myNSEEnt.StartStation - aEnt[i].EndStation;


                                                        // Example: this element ends at 2400 and a slower
                                                        // element starts at 2600, with Vp 900. The gap of
                                                        // 200 is short, so SE_End = 2600 − 900 = 1700.
                                                        if (VpFunction > distNElem)
                                                        {
                                                            if (SE_End == -1)
                                                            {
                                                                // When the next-side checks set no bound, SE_End
                                                                // stays -1 and the element's own EndStation is used
                                                                // when it is stored.
                                                                SE_End = myNSEEnt.StartStation - VpFunction;
                                                            }
                                                            else
                                                            {
                                                                SE_End = Math.Min(myNSEEnt.StartStation - VpFunction, SE_End);
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                            //mi cerco eventuali altri elementi precedenti
                                            myPSubEnt = recuperaPreviousSubEnt(aEnt[i].StartStation, aEnt[i].EndStation, RECALCULATEDS);
                                            if (myPSubEnt.Length > 0)
                                            {
                                                double curRads = 0;
                                                if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                                {
                                                    AlignmentSubEntityLine Line = (AlignmentSubEntityLine)aEnt[i];
                                                    curRads = 0;
                                                }
                                                else if (aEnt[i].SubEntityType == AlignmentSubEntityType.Arc)
                                                {
                                                    AlignmentSubEntityArc Arc = (AlignmentSubEntityArc)aEnt[i];
                                                    curRads = Arc.Radius;
                                                }

                                                curDesingSp = calcolaDesignSpeed((aEnt[i].StartStation + aEnt[i].EndStation) / 2);

                                                for (int curPrev = 0; curPrev < myPSubEnt.Length; curPrev++)
                                                {
                                                    myAlignmentSubEntity myPSEEnt = myPSubEnt[curPrev];

                                                    curRads = 0;
                                                    if (myPSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        curRads = 0;
                                                    }
                                                    else if (myPSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                    {
                                                        curRads = myPSEEnt.Radius;
                                                    }

                                                    double prevDesignSp = calcolaDesignSpeed((myPSEEnt.StartStation + myPSEEnt.EndStation) / 2);
                                                    if (prevDesignSp < curDesingSp) //la precedente è più piccola
                                                    {
                                                        double maxVp = this.calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevDesignSp, curDesingSp);
                                                        double VpFunction = Math.Abs((prevDesignSp - curDesingSp) * (prevDesignSp + (curDesingSp)) / 2 / (ACCELERATION));

                                                        // As above, the constant-speed start is pushed to Vp
                                                        // after the slower previous element.
                                                        double distNElem = aEnt[i].StartStation - myPSEEnt.EndStation;


                                                        if (VpFunction > distNElem)
                                                        {
                                                            if (SE_St == -1)
                                                            {
                                                                // The pushed start is counted from the slower
                                                                // element's end, not from this element's start, so
                                                                // it can land past this element's own end and leave
                                                                // nothing to store.
                                                                SE_St = myPSEEnt.EndStation + VpFunction;
                                                            }
                                                            else
                                                            {
                                                                SE_St = Math.Max(myPSEEnt.EndStation + VpFunction, SE_St);
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            // Line pieces are stored with radius 0. Arc pieces
                                            // keep the radius and direction of the alignment arc.
                                            if (SE_St != -1 || SE_End != -1)
                                            {
                                                // The element's own type decides the stored shape.
                                                // An arc piece reads Radius and Clockwise straight
                                                // from the alignment arc by casting aEnt[i].
                                                if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                                {
                                                    double st_Start;
                                                    double st_End;


                                                    if (SE_St != -1)
                                                    {
                                                        st_Start = SE_St;
                                                    }
                                                    else
                                                    {
                                                        st_Start = aEnt[i].StartStation;
                                                    }

                                                    if (SE_End != -1)
                                                    {
                                                        st_End = SE_End;
                                                    }
                                                    else
                                                    {
                                                        st_End = aEnt[i].EndStation;
                                                    }
                                                    // Continuing the example, an element 1000–2400 with
                                                    // SE_End 1700 and no start bound is stored as
                                                    // 1000–1700. The stretch up to the next stored piece
                                                    // is what the drawing step hands to
                                                    // disegnaTransizione.
                                                    try
                                                    {
                                                        // A stretch squeezed from both sides until the ends
                                                        // meet or cross is dropped.
                                                        if (st_End > st_Start)
                                                        {
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                            thisARSE.StartStation = st_Start;
                                                            thisARSE.EndStation = st_End;
                                                            thisARSE.Clockwise = true;
                                                            thisARSE.Radius = 0;
                                                            thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                            mySubEnt[mySE] = thisARSE;
                                                            mySE += 1;

                                                        }
                                                    }
                                                    catch (SystemException)
                                                    {
                                                        //coincidono
                                                    }
                                                }
                                                else
                                                {
                                                    double st_Start;
                                                    double st_End;


                                                    if (SE_St != -1)
                                                    {
                                                        st_Start = SE_St;
                                                    }
                                                    else
                                                    {
                                                        st_Start = aEnt[i].StartStation;
                                                    }

                                                    if (SE_End != -1)
                                                    {
                                                        st_End = SE_End;
                                                    }
                                                    else
                                                    {
                                                        st_End = aEnt[i].EndStation;
                                                    }

                                                    if (st_End > st_Start)
                                                    {
                                                        try
                                                        {
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                            thisARSE.StartStation = st_Start;
                                                            thisARSE.EndStation = st_End;
                                                            // The cast is only reached for non-line elements.
                                                            // Spirals never get here, so in practice it reads an
                                                            // arc.
                                                            AlignmentSubEntityArc thisArc = (AlignmentSubEntityArc)aEnt[i];
                                                            thisARSE.Radius = thisArc.Radius;
                                                            thisARSE.Clockwise = thisArc.Clockwise;
                                                            thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                            mySubEnt[mySE] = thisARSE;
                                                            mySE += 1;
                                                        }
                                                        catch (SystemException)
                                                        {

                                                        }
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                //non va bene per nessuno / non necessita di trattamenti
                                                if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                                {
                                                    // An element with no slower neighbour close enough
                                                    // is copied whole, with the same line defaults as
                                                    // everywhere else.
                                                    try
                                                    {
                                                        Array.Resize(ref mySubEnt, mySE + 1);
                                                        myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                        thisARSE.StartStation = aEnt[i].StartStation;
                                                        thisARSE.EndStation = aEnt[i].EndStation;
                                                        thisARSE.Clockwise = true;
                                                        thisARSE.Radius = 0;
                                                        thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                        mySubEnt[mySE] = thisARSE;
                                                        mySE += 1;
                                                    }
                                                    catch (SystemException)
                                                    {
                                                        //coincidono
                                                    }
                                                }
                                                else
                                                {
                                                    try
                                                    {
                                                        Array.Resize(ref mySubEnt, mySE + 1);
                                                        myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                        thisARSE.StartStation = aEnt[i].StartStation;
                                                        thisARSE.EndStation = aEnt[i].EndStation;
                                                        AlignmentSubEntityArc thisArc = (AlignmentSubEntityArc)aEnt[i];
                                                        thisARSE.Radius = thisArc.Radius;
                                                        thisARSE.Clockwise = thisArc.Clockwise;
                                                        thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                        mySubEnt[mySE] = thisARSE;
                                                        mySE += 1;
                                                    }
                                                    catch (SystemException)
                                                    {

                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // The neighbour lists are cleared so that the postSE
                                            // piece cannot reuse results from the knob loop.
                                            myNSubEnt = new myAlignmentSubEntity[0];
                                            // This branch runs only when at least one knob fell
                                            // inside the element. What is left after the last knob
                                            // is handled here as postSE.
                                            myPSubEnt = new myAlignmentSubEntity[0];

                                            //se invece ci sono delle manopole dopo la prima transizione
                                            myAlignmentSubEntity postSE = new myAlignmentSubEntity();
                                            postSE.Radius = -1;
                                            postSE.RadiusIn = -1;
                                            postSE.StartStation = 0;
                                            postSE.EndStation = 0;

                                            postSE.AlignementType = AlignmentSubEntityType.Spiral;
                                            postSE.Clockwise = true;
                                            // The remainder runs from thisStation, which the knob
                                            // loop left at the last knob's station, to the
                                            // element's end. If the last knob sits exactly on the
                                            // element end, the station test inside the cases fails
                                            // and no remainder is built.
                                            switch (thisAE.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    lastSETYPE = AlignmentSubEntityType.Arc;
                                                    AlignmentSubEntityArc thisArc = (AlignmentSubEntityArc)thisAE;
                                                    try
                                                    {
                                                        //posso avere una manopola che coincide con l'inizio della spirale
                                                        //questo mi ucciderebbe il codice
                                                        if (thisEndStation > thisStation)
                                                        {
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                            thisARSE.StartStation = thisStation;
                                                            thisARSE.EndStation = thisEndStation;
                                                            AlignmentSubEntityArc newSE = thisArc;
                                                            thisARSE.Radius = newSE.Radius;
                                                            thisARSE.Clockwise = newSE.Clockwise;
                                                            thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                            //la mia spirale pre-transiione da il radio dell'elemento
                                                            //i miei elementi direzionali hanno sempre radio 0

                                                            postSE = thisARSE;
                                                        }
                                                    }
                                                    catch (SystemException)
                                                    {
                                                    }

                                                    break;
                                                case AlignmentSubEntityType.Line:
                                                    lastSETYPE = AlignmentSubEntityType.Line;
                                                    AlignmentSubEntityLine thisLine = (AlignmentSubEntityLine)thisAE;

                                                    try
                                                    {
                                                        //posso avere una manopola che coincide con l'inizio della spirale
                                                        //questo mi ucciderebbe il codice
                                                        if (thisEndStation > thisStation)
                                                        {
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                            thisARSE.StartStation = thisStation;
                                                            thisARSE.EndStation = thisEndStation;
                                                            AlignmentSubEntityLine newSE = thisLine;
                                                            thisARSE.Clockwise = true;
                                                            thisARSE.Radius = 0;
                                                            thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                            //la mia spirale pre-transiione da il radio dell'elemento
                                                            //i miei elementi direzionali hanno sempre radio 0
                                                            postSE = thisARSE;
                                                        }
                                                    }
                                                    catch (SystemException)
                                                    { }

                                                    break;
                                                case AlignmentSubEntityType.Spiral:
                                                    break;
                                                default:
                                                    break;
                                            }

                                            // The remainder has its own pair of bounds, reset
                                            // here, so bounds left by the knob pieces in SE_St_Pr
                                            // and SE_St_Nx cannot apply to it.
                                            SE_End_Pr = -1;
                                            SE_End_Nx = -1;



                                            // As with preSE, radius -1 means no piece was built
                                            // and nothing is stored.
                                            if (postSE.Radius != -1)
                                            {

                                                myNSubEnt = recuperaNextSubEnt(postSE.StartStation, postSE.EndStation, RECALCULATEDS);
                                                if (myNSubEnt.Length > 0)
                                                {
                                                    double curRadNext = 0;
                                                    if (thisAE.SubEntityType == AlignmentSubEntityType.Line)
                                                    {
                                                        curRadNext = 0;
                                                    }
                                                    else if (thisAE.SubEntityType == AlignmentSubEntityType.Arc)
                                                    {
                                                        curRadNext = postSE.Radius;
                                                    }


                                                    // The remainder's speed is read at its own midpoint.
                                                    // It can differ from the speed read for earlier
                                                    // pieces of the same element when a knob changes the
                                                    // value.
                                                    curDesingSp = calcolaDesignSpeed((postSE.StartStation + postSE.EndStation) / 2);


                                                    for (int curNxt = 0; curNxt < myNSubEnt.Length; curNxt++)
                                                    {
                                                        myAlignmentSubEntity myNSEEnt = myNSubEnt[curNxt];

                                                        curRadNext = 0;
                                                        if (myNSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                        {
                                                            curRadNext = 0;
                                                        }
                                                        else if (myNSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                        {
                                                            curRadNext = myNSEEnt.Radius;
                                                        }

                                                        double nxtDesingSp = calcolaDesignSpeed((myNSEEnt.StartStation + myNSEEnt.EndStation) / 2);

                                                        if (nxtDesingSp < curDesingSp) //la successiva è più piccola
                                                        {

                                                            double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, curDesingSp, nxtDesingSp);
                                                            double VpFunction = Math.Abs((curDesingSp - nxtDesingSp) * (curDesingSp + (nxtDesingSp)) / 2 / (ACCELERATION));

                                                            // The gap is measured from the remainder's end, not
                                                            // from the original element's end.
                                                            double distNElem = myNSEEnt.StartStation - postSE.EndStation;


                                                            if (VpFunction > distNElem)
                                                            {
                                                                if (SE_End_Nx == -1)
                                                                {
                                                                    SE_End_Nx = myNSEEnt.StartStation - VpFunction;
                                                                }
                                                                else
                                                                {
                                                                    SE_End_Nx = Math.Min(myNSEEnt.StartStation - VpFunction, SE_End_Nx);
                                                                }

                                                            }
                                                        }
                                                    }
                                                }

                                                //mi cerco eventuali altri elementi precedenti
                                                myPSubEnt = recuperaPreviousSubEnt(postSE.StartStation, postSE.EndStation, RECALCULATEDS);

                                                if (myPSubEnt.Length > 0)
                                                {
                                                    double curRads = 0;
                                                    if (postSE.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        curRads = 0;
                                                    }
                                                    else if (postSE.AlignementType == AlignmentSubEntityType.Arc)
                                                    {
                                                        curRads = postSE.Radius;
                                                    }

                                                    curDesingSp = calcolaDesignSpeed((postSE.StartStation + postSE.EndStation) / 2);

                                                    for (int curPrev = 0; curPrev < myPSubEnt.Length; curPrev++)
                                                    {
                                                        myAlignmentSubEntity myPSEEnt = myPSubEnt[curPrev];

                                                        curRads = 0;
                                                        if (myPSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                        {
                                                            curRads = 0;
                                                        }
                                                        else if (myPSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                        {
                                                            curRads = myPSEEnt.Radius;
                                                        }

                                                        double prevDesignSp = calcolaDesignSpeed((myPSEEnt.StartStation + myPSEEnt.EndStation) / 2);
                                                        if (prevDesignSp < curDesingSp) //la precedente è più piccola
                                                        {

                                                            double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevDesignSp, curDesingSp);
                                                            double VpFunction = Math.Abs((prevDesignSp - curDesingSp) * (prevDesignSp + (curDesingSp)) / 2 / (ACCELERATION));

                                                            // The gap is measured to the remainder's start,
                                                            // which is the last knob's station, not the
                                                            // element's start.
                                                            double distNElem = postSE.StartStation - myPSEEnt.EndStation;


                                                            if (VpFunction > distNElem)
                                                            {
                                                                if (SE_End_Pr == -1)
                                                                {
                                                                    SE_End_Pr = myPSEEnt.EndStation + VpFunction;
                                                                }
                                                                else
                                                                {
                                                                    SE_End_Pr = Math.Max(myPSEEnt.EndStation + VpFunction, SE_End_Pr);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                // The same bound handling as for preSE, applied to
                                                // the remainder piece.
                                                if (SE_End_Pr != -1 || SE_End_Nx != -1)
                                                {
                                                    if (postSE.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        double st_Start;
                                                        double st_End;


                                                        if (SE_End_Pr != -1)
                                                        {
                                                            st_Start = SE_End_Pr;
                                                        }
                                                        else
                                                        {
                                                            st_Start = postSE.StartStation;
                                                        }

                                                        if (SE_End_Nx != -1)
                                                        {
                                                            st_End = SE_End_Nx;
                                                        }
                                                        else
                                                        {
                                                            st_End = postSE.EndStation;
                                                        }
                                                        // A shortened remainder is stored without a
                                                        // placeholder. Only the full-length arc remainder
                                                        // further below is followed by one.
                                                        if (st_End > st_Start)
                                                        {

                                                            try
                                                            {
                                                                Array.Resize(ref mySubEnt, mySE + 1);
                                                                myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                                thisARSE.StartStation = st_Start;
                                                                thisARSE.EndStation = st_End;
                                                                thisARSE.Radius = 0;
                                                                thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                                thisARSE.Clockwise = true;
                                                                mySubEnt[mySE] = thisARSE;
                                                                mySE += 1;

                                                            }
                                                            catch (SystemException)
                                                            {

                                                            }
                                                        }

                                                    }
                                                    else
                                                    {
                                                        double st_Start;
                                                        double st_End;


                                                        if (SE_End_Pr != -1)
                                                        {
                                                            st_Start = SE_End_Pr;
                                                        }
                                                        else
                                                        {
                                                            st_Start = postSE.StartStation;
                                                        }

                                                        if (SE_End_Nx != -1)
                                                        {
                                                            st_End = SE_End_Nx;
                                                        }
                                                        else
                                                        {
                                                            st_End = postSE.EndStation;
                                                        }
                                                        if (st_End > st_Start)
                                                        {
                                                            try
                                                            {
                                                                Array.Resize(ref mySubEnt, mySE + 1);
                                                                myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                                thisARSE.StartStation = st_Start;
                                                                thisARSE.EndStation = st_End;
                                                                thisARSE.Radius = postSE.Radius;
                                                                thisARSE.Clockwise = postSE.Clockwise;

                                                                thisARSE.AlignementType = AlignmentSubEntityType.Arc;


                                                                mySubEnt[mySE] = thisARSE;
                                                                mySE += 1;

                                                            }
                                                            catch (SystemException)
                                                            {

                                                            }
                                                        }

                                                    }
                                                }
                                                else
                                                {
                                                    //non va bene per nessuno
                                                    if (postSE.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        try
                                                        {
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                            thisARSE.StartStation = postSE.StartStation;
                                                            thisARSE.EndStation = postSE.EndStation;
                                                            thisARSE.Clockwise = true;
                                                            thisARSE.Radius = 0;
                                                            thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                            mySubEnt[mySE] = thisARSE;
                                                            mySE += 1;
                                                        }
                                                        catch (SystemException) { }
                                                    }
                                                    else
                                                    {
                                                        // This is the only place a placeholder slot is
                                                        // added. It always follows a full-length arc
                                                        // remainder, so the drawing loop and the end search
                                                        // both have to step over it.
                                                        try
                                                        {
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                            thisARSE.StartStation = postSE.StartStation;
                                                            thisARSE.EndStation = postSE.EndStation;
                                                            thisARSE.Radius = postSE.Radius;
                                                            thisARSE.Clockwise = postSE.Clockwise;

                                                            thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                            mySubEnt[mySE] = thisARSE;
                                                            mySE += 1;



                                                            // An extra entry with Radius and RadiusIn at -1
                                                            // follows an unshortened arc remainder. The drawing
                                                            // loop skips such entries, and the end search skips
                                                            // entries whose stations are both 0.
                                                            Array.Resize(ref mySubEnt, mySE + 1);
                                                            mySubEnt[mySE].Radius = -1;
                                                            mySubEnt[mySE].RadiusIn = -1;
                                                            mySE += 1;
                                                        }
                                                        catch (SystemException) { }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        //forzo creazione
                                        double SE_St = -1;
                                        // This path derives every speed from geometry through
                                        // calcolaVP with ROAD_CLASS, and reads no knobs while
                                        // bounding.
                                        double SE_End = -1;

                                        // Each element is handled whole, with no knob splitting.
                                        // One element gives at most one stored piece here, and
                                        // none when its bounds cross.
                                        myNSubEnt = recuperaNextSubEnt(aEnt[i].StartStation, aEnt[i].EndStation, RECALCULATEDS);
                                        if (myNSubEnt.Length > 0)
                                        {
                                            double curRadNext = 0;
                                            if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                            {
                                                AlignmentSubEntityLine Line = (AlignmentSubEntityLine)aEnt[i];
                                                curRadNext = 0;
                                            }
                                            else if (aEnt[i].SubEntityType == AlignmentSubEntityType.Arc)
                                            {
                                                AlignmentSubEntityArc Arc = (AlignmentSubEntityArc)aEnt[i];
                                                curRadNext = Arc.Radius;
                                            }

                                            // A line counts as radius 0 for calcolaVP, and an arc
                                            // uses its own radius.
                                            curDesingSp = calcolaVP(curRadNext, ROAD_CLASS);

                                            // Example: a line followed by an arc. If calcolaVP
                                            // returns 90 for the line and 60 for the arc, the arc
                                            // is slower and the line's end may be pulled back. If
                                            // the arc came out faster, nothing would change.
                                            for (int curNxt = 0; curNxt < myNSubEnt.Length; curNxt++)
                                            {
                                                myAlignmentSubEntity myNSEEnt = myNSubEnt[curNxt];

                                                curRadNext = 0;
                                                if (myNSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                {
                                                    curRadNext = 0;
                                                }
                                                else if (myNSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                {
                                                    curRadNext = myNSEEnt.Radius;
                                                }

                                                // Neighbour speeds also come from their stored
                                                // radius: a line neighbour passes 0 and an arc
                                                // neighbour passes its Radius.
                                                double nxtDesingSp = calcolaVP(curRadNext, ROAD_CLASS);

                                                if (nxtDesingSp < curDesingSp) //la successiva è più piccola
                                                {
                                                    double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, curDesingSp, nxtDesingSp);
                                                    // This is the same braking distance |v1² − v2²| /
                                                    // (2·ACCELERATION), now using the speeds that follow
                                                    // from the radii.
                                                    double VpFunction = Math.Abs((curDesingSp - nxtDesingSp) * (curDesingSp + (nxtDesingSp)) / 2 / (ACCELERATION));

                                                    double distNElem = myNSEEnt.StartStation - aEnt[i].EndStation;


                                                    // The constant-speed end is pulled back only when
                                                    // the free gap to the slower next element is shorter
                                                    // than the braking distance.
                                                    if (VpFunction > distNElem)
                                                    {
                                                        if (SE_End == -1)
                                                        {
                                                            SE_End = myNSEEnt.StartStation - VpFunction;
                                                        }
                                                        else
                                                        {
                                                            SE_End = Math.Min(myNSEEnt.StartStation - VpFunction, SE_End);
                                                        }

                                                    }
                                                }
                                            }
                                        }

                                        //mi cerco eventuali altri elementi precedenti
                                        myPSubEnt = recuperaPreviousSubEnt(aEnt[i].StartStation, aEnt[i].EndStation, RECALCULATEDS);
                                        if (myPSubEnt.Length > 0)
                                        {
                                            double curRads = 0;
                                            if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                            {
                                                AlignmentSubEntityLine Line = (AlignmentSubEntityLine)aEnt[i];
                                                curRads = 0;
                                            }
                                            else if (aEnt[i].SubEntityType == AlignmentSubEntityType.Arc)
                                            {
                                                AlignmentSubEntityArc Arc = (AlignmentSubEntityArc)aEnt[i];
                                                curRads = Arc.Radius;
                                            }

                                            curDesingSp = calcolaVP(curRads, ROAD_CLASS);

                                            for (int curPrev = 0; curPrev < myPSubEnt.Length; curPrev++)
                                            {
                                                myAlignmentSubEntity myPSEEnt = myPSubEnt[curPrev];

                                                curRads = 0;
                                                if (myPSEEnt.AlignementType == AlignmentSubEntityType.Line)
                                                {
                                                    curRads = 0;
                                                }
                                                else if (myPSEEnt.AlignementType == AlignmentSubEntityType.Arc)
                                                {
                                                    curRads = myPSEEnt.Radius;
                                                }

                                                double prevDesignSp = calcolaVP(curRads, ROAD_CLASS);
                                                if (prevDesignSp < curDesingSp) //la precedente è più piccola
                                                {
                                                    double maxVp = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevDesignSp, curDesingSp);
                                                    double VpFunction = Math.Abs((prevDesignSp - curDesingSp) * (prevDesignSp + (curDesingSp)) / 2 / (ACCELERATION));

                                                    double distNElem = aEnt[i].StartStation - myPSEEnt.EndStation;


                                                    // The constant-speed start is pushed forward only
                                                    // when the gap from the slower previous element is
                                                    // too short to accelerate.
                                                    if (VpFunction > distNElem)
                                                    {
                                                        if (SE_St == -1)
                                                        {
                                                            // The start moves forward by the full distance
                                                            // needed to accelerate, counted from the end of the
                                                            // slower element. A start bound from a farther
                                                            // element can still win through Math.Max.
                                                            SE_St = myPSEEnt.EndStation + VpFunction;
                                                        }
                                                        else
                                                        {
                                                            SE_St = Math.Max(myPSEEnt.EndStation + VpFunction, SE_St);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        if (SE_St != -1 || SE_End != -1)
                                        {
                                            if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                            {
                                                double st_Start;
                                                double st_End;


                                                if (SE_St != -1)
                                                {
                                                    st_Start = SE_St;
                                                }
                                                else
                                                {
                                                    st_Start = aEnt[i].StartStation;
                                                }

                                                if (SE_End != -1)
                                                {
                                                    st_End = SE_End;
                                                }
                                                else
                                                {
                                                    st_End = aEnt[i].EndStation;
                                                }

                                                // A zero or negative remainder is not stored.
                                                if (st_End > st_Start)
                                                {
                                                    try
                                                    {
                                                        Array.Resize(ref mySubEnt, mySE + 1);
                                                        myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                        thisARSE.StartStation = st_Start;
                                                        thisARSE.EndStation = st_End;
                                                        thisARSE.Clockwise = true;
                                                        thisARSE.Radius = 0;
                                                        thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                        mySubEnt[mySE] = thisARSE;
                                                        mySE += 1;

                                                    }
                                                    catch (SystemException)
                                                    {
                                                        //coincidono
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                double st_Start;
                                                double st_End;


                                                if (SE_St != -1)
                                                {
                                                    st_Start = SE_St;
                                                }
                                                else
                                                {
                                                    st_Start = aEnt[i].StartStation;
                                                }

                                                if (SE_End != -1)
                                                {
                                                    st_End = SE_End;
                                                }
                                                else
                                                {
                                                    st_End = aEnt[i].EndStation;
                                                }
                                                if (st_End > st_Start)
                                                {
                                                    try
                                                    {
                                                        Array.Resize(ref mySubEnt, mySE + 1);
                                                        myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                        thisARSE.StartStation = st_Start;
                                                        thisARSE.EndStation = st_End;
                                                        AlignmentSubEntityArc thisArc = (AlignmentSubEntityArc)aEnt[i];
                                                        thisARSE.Radius = thisArc.Radius;
                                                        thisARSE.Clockwise = thisArc.Clockwise;
                                                        thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                        mySubEnt[mySE] = thisARSE;
                                                        mySE += 1;

                                                    }
                                                    catch (SystemException)
                                                    {

                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            //non va bene per nessuno / non necessita di trattamenti
                                            if (aEnt[i].SubEntityType == AlignmentSubEntityType.Line)
                                            {
                                                // With no close slower neighbour on either side, the
                                                // element is copied from its StartStation to its
                                                // EndStation without change.
                                                try
                                                {
                                                    Array.Resize(ref mySubEnt, mySE + 1);
                                                    myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                    thisARSE.StartStation = aEnt[i].StartStation;
                                                    thisARSE.EndStation = aEnt[i].EndStation;
                                                    thisARSE.Clockwise = true;
                                                    thisARSE.Radius = 0;
                                                    thisARSE.AlignementType = AlignmentSubEntityType.Line;
                                                    mySubEnt[mySE] = thisARSE;
                                                    mySE += 1;
                                                }
                                                catch (SystemException)
                                                {
                                                    //coincidono
                                                }
                                            }
                                            else
                                            {
                                                try
                                                {
                                                    Array.Resize(ref mySubEnt, mySE + 1);
                                                    myAlignmentSubEntity thisARSE = new myAlignmentSubEntity();
                                                    thisARSE.StartStation = aEnt[i].StartStation;
                                                    thisARSE.EndStation = aEnt[i].EndStation;
                                                    // An arc piece carries the alignment arc's Radius,
                                                    // which the drawing loop passes back to calcolaVP,
                                                    // and its Clockwise flag, which the drawing loop
                                                    // uses only for the sign of k2.
                                                    AlignmentSubEntityArc thisArc = (AlignmentSubEntityArc)aEnt[i];
                                                    thisARSE.Radius = thisArc.Radius;
                                                    thisARSE.Clockwise = thisArc.Clockwise;
                                                    thisARSE.AlignementType = AlignmentSubEntityType.Arc;
                                                    mySubEnt[mySE] = thisARSE;
                                                    mySE += 1;
                                                }
                                                catch (SystemException)
                                                {

                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // LastEntity ends the walk. EntityAfter is only read for entities
                            // before it.
                            if (aEnt.EntityId != m_Alignment.Entities.LastEntity)
                            {
                                aTrackerIndex = aEnt.EntityAfter;
                            }
                            else
                            {
                                // -1 is the value the while condition tests for, so setting it
                                // ends the walk after the last entity's sub-entities have been
                                // collected.
                                aTrackerIndex = -1;
                            }

                        }

                        // mySubEnt only grows, so its length equals the number of slots, including
                        // any placeholder entries.
                        myCntSE = mySubEnt.Length;

                        //passo al disegno
                        int myIdx = 0;

                        // Radius -1 on lastsE means nothing has been drawn yet, so no transition
                        // is drawn before the first tangent.
                        myAlignmentSubEntity lastsE = new myAlignmentSubEntity();
                        lastsE.StartStation = 0;
                        lastsE.EndStation = 0;
                        lastsE.Radius = -1;
                        // Both radii are set to -1, the same marker the placeholders use. Only
                        // Radius is tested when deciding whether a transition is drawn.
                        lastsE.RadiusIn = -1;

                        // This holds the speed of the last drawn tangent. It is only read once
                        // lastsE has been set.
                        double lastVP = -1;

                        // Pieces are drawn in the order they were stored, which follows the entity
                        // walk. Each transition therefore joins a piece to the one drawn just
                        // before it.
                        while (myIdx < myCntSE)
                        {
                            myAlignmentSubEntity curSE = mySubEnt[myIdx];

                            double curVP;

                            Autodesk.AutoCAD.Geometry.Point2d a;
                            Autodesk.AutoCAD.Geometry.Point2d b;
                            double k2 = 0;
                            Autodesk.Civil.DatabaseServices.ProfileTangent z = null;

                            int c2 = 1;

                            // Placeholder entries, with both radii at -1, are skipped and do not
                            // become lastsE.
                            if (curSE.Radius != -1 || curSE.RadiusIn != -1)
                            {


                                // Only Arc and Line are drawn. Any other type falls to default, is
                                // not drawn and does not become lastsE.
                                switch (curSE.AlignementType)
                                {
                                    case AlignmentSubEntityType.Arc:
                                        myAlignmentSubEntity ArcSE = curSE;

                                        // Counter-clockwise arcs get a negative sign. k2 scales
                                        // 1/R by magnitudo, and an infinite radius gives 0.
                                        if (!ArcSE.Clockwise) c2 = -1;

                                        // Example: a counter-clockwise arc of radius 400 with
                                        // magnitudo 1000 gives k2 = 1/400·1000·(−1) = −2.5.
                                        if (!Double.IsInfinity(ArcSE.Radius))
                                        {
                                            k2 = 1 / ArcSE.Radius * magnitudo * c2;
                                        }
                                        else { k2 = 0; }
                                        a = new Autodesk.AutoCAD.Geometry.Point2d(curSE.StartStation, k2);
                                        b = new Autodesk.AutoCAD.Geometry.Point2d(curSE.EndStation, k2);

                                        //calcolo la velocità...
                                        if (this.RECALCULATEDS)
                                        {
                                            // With recalculation the speed comes from the radius.
                                            // Otherwise it is read from the knobs at the piece's
                                            // start station.
                                            curVP = calcolaVP(ArcSE.Radius, ROAD_CLASS);
                                        }
                                        else
                                        {
                                            // Without recalculation the speed is read at the
                                            // piece's start station, not at its midpoint as in the
                                            // bounding step. The drawn height is the value that
                                            // holds where the piece begins.
                                            curVP = calcolaDesignSpeed(ArcSE.StartStation);
                                        }


                                        // A non-positive speed draws nothing and leaves lastsE
                                        // unchanged, so the next transition links back to the last
                                        // piece actually drawn.
                                        if (curVP > 0)
                                        {
                                            // The tangent is flat: both ends take curVP, with the
                                            // piece's stations as x. Example: a piece 1200–2500 at
                                            // 70 becomes the line from (1200, 70) to (2500, 70).
                                            a = new Autodesk.AutoCAD.Geometry.Point2d(curSE.StartStation, curVP);
                                            b = new Autodesk.AutoCAD.Geometry.Point2d(curSE.EndStation, curVP);
                                            try
                                            {

                                                // Each piece becomes a flat tangent at its speed,
                                                // from its start station to its end station.
                                                z = m_SpeedProfile.Entities.AddFixedTangent(a, b);

                                                //se il precedente era una curva devo creare una clothoide con le caratteristiche
                                                if (lastsE.Radius != -1)
                                                {
                                                    // The transition is added after the new tangent and
                                                    // spans from the end of the last drawn piece to the
                                                    // start of this one. calcolaVpMax receives the
                                                    // earlier speed first and the later one second.
                                                    double maxVp = this.calcolaVpMax(ROAD_CLASS, RECALCULATEDS, lastVP, curVP);
                                                    // For example, speeds of 80 and 60 with ACCELERATION
                                                    // 0.8 give 20·140/2/0.8 = 1750.
                                                    double VpFunction = Math.Abs((lastVP - curVP) * (curVP + (lastVP)) / 2 / (ACCELERATION));
                                                    // disegnaTransizione receives the free gap together
                                                    // with the needed distance VpFunction, the cap
                                                    // maxVp, both speeds and both stations. Example: the
                                                    // last piece ends at 2287.5 at 90 and this one
                                                    // starts at 5100 at 60, giving a gap of 2812.5
                                                    // against a Vp of 2812.5.
                                                    double distNElem = curSE.StartStation - lastsE.EndStation;
                                                    //calcolo se ho abbastanza spazio

                                                    this.disegnaTransizione(distNElem, VpFunction, maxVp, lastVP, curVP, curSE.StartStation, lastsE.EndStation);
                                                }
                                                // lastsE and lastVP are only updated after a
                                                // successful add, so a failed tangent is not used as
                                                // the start of a transition.
                                                lastsE = curSE;
                                                lastVP = curVP;


                                            }
                                            catch (SystemException)
                                            {
                                            }
                                        }




                                        break;
                                    case AlignmentSubEntityType.Line:

                                        myAlignmentSubEntity LineSE = curSE;




                                        //calcolo la velocità...
                                        if (this.RECALCULATEDS)
                                        {
                                            // A line uses radius 0 in calcolaVP.
                                            curVP = calcolaVP(0, ROAD_CLASS);
                                        }
                                        else
                                        {
                                            // As for arcs, the knob-based speed is read at the
                                            // line's start station.
                                            curVP = calcolaDesignSpeed(LineSE.StartStation);
                                        }


                                        if (curVP > 0)
                                        {
                                            a = new Autodesk.AutoCAD.Geometry.Point2d(curSE.StartStation, curVP);
                                            b = new Autodesk.AutoCAD.Geometry.Point2d(curSE.EndStation, curVP);
                                            try
                                            {

                                                z = m_SpeedProfile.Entities.AddFixedTangent(a, b);

                                                //se il precedente era una curva devo creare una clothoide con le caratteristiche
                                                if (lastsE.Radius != -1)
                                                {
                                                    // The test is lastsE.Radius != -1, and drawn lines
                                                    // have radius 0, so a transition is drawn after any
                                                    // earlier drawn piece, whether it was a line or an
                                                    // arc.
                                                    double maxVp = this.calcolaVpMax(ROAD_CLASS, RECALCULATEDS, lastVP, curVP);
                                                    double VpFunction = Math.Abs((lastVP - curVP) * (curVP + (lastVP)) / 2 / (ACCELERATION));
                                                    double distNElem = curSE.StartStation - lastsE.EndStation;
                                                    //calcolo se ho abbastanza spazio

                                                    this.disegnaTransizione(distNElem, VpFunction, maxVp, lastVP, curVP, curSE.StartStation, lastsE.EndStation);
                                                }
                                                lastsE = curSE;
                                                lastVP = curVP;

                                            }
                                            catch (SystemException)
                                            {
                                            }
                                        }
                                        break;
                                    default:
                                        break;
                                }
                            }
                            myIdx += 1;
                        }

                        // These fill the stretch from the alignment start to the first stored
                        // piece, and from the last piece to the alignment end.
                        double SE_Max_Start = 0;
                        // SE_Max_Start holds a distance along the alignment, while SE_Max_Systart
                        // and SE_Max_Radius hold speeds. Their roles as starting speed and reached
                        // speed swap between the lead-in and the trailing fill.
                        double SE_Max_Systart = 0;
                        double SE_Max_Radius = 0;
                        // The lead-in below reads mySubEnt[0]. If no piece was stored, that read
                        // throws IndexOutOfRangeException and the outer catch reports it. The
                        // knobs are then left as they were, because they are rewritten only after
                        // both fills.
                        ProfileTangent SE_Max_Ent = null;

                        //aggiungo in cima il primo

                        myAlignmentSubEntity lSE = mySubEnt[0];
                        // The lead-in is only drawn when the first piece starts after the
                        // alignment start, for example because a leading spiral was skipped.
                        if (lSE.StartStation != firstSubEnt.StartStation)
                        {
                            // Example: the first sub-entity starts at 0 and the first stored piece
                            // at 1000, which gives SE_Max_Start = 1000.
                            SE_Max_Start = lSE.StartStation - firstSubEnt.StartStation;
                            if (RECALCULATEDS)
                            {
                                if (lSE.AlignementType == AlignmentSubEntityType.Arc)
                                {
                                    // With recalculation, the first piece's speed comes from its
                                    // radius, or from 0 for a line, just as in the drawing loop.
                                    SE_Max_Systart = calcolaVP(lSE.Radius, ROAD_CLASS);
                                }
                                else
                                {
                                    SE_Max_Systart = calcolaVP(0, ROAD_CLASS);
                                }
                            }
                            else
                            {
                                // Without recalculation, the first piece's speed is read from the
                                // knobs at its start station.
                                SE_Max_Systart = calcolaDesignSpeed(lSE.StartStation);
                            }
                            // The speed reachable at the alignment start is v = √(v0² +
                            // 2·ACCELERATION·s), capped by the design speed there. For example, v0
                            // = 60, ACCELERATION 0.8 and s = 1000 give √(3600 + 1600) ≈ 72.1.
                            SE_Max_Radius = Math.Sqrt(SE_Max_Systart * SE_Max_Systart + 2 * ACCELERATION * SE_Max_Start);
                            // The cap is read at the alignment start before the knobs are
                            // rewritten below, so it reflects the knobs as they stood when the
                            // method began.
                            double desSpMax = calcolaDesignSpeed(firstSubEnt.StartStation);
                            if (SE_Max_Radius > desSpMax) SE_Max_Radius = desSpMax;

                            // Point1 sits at the alignment start and Point2 at the first piece's
                            // start, so the lead-in tangent is added from lower to higher station.
                            Autodesk.AutoCAD.Geometry.Point2d SE_Max_Point1 = new Autodesk.AutoCAD.Geometry.Point2d(firstSubEnt.StartStation, SE_Max_Radius);
                            Autodesk.AutoCAD.Geometry.Point2d SE_Max_Point2 = new Autodesk.AutoCAD.Geometry.Point2d(lSE.StartStation, SE_Max_Systart);

                            // The lead-in tangent runs from the alignment start at the capped
                            // speed down to the first piece's speed.
                            SE_Max_Ent = m_SpeedProfile.Entities.AddFixedTangent(SE_Max_Point1, SE_Max_Point2);
                        }

                        //e poi alla fine

                        int lstIdx = 1;
                        // The search walks back from the end past entries whose stations are both
                        // 0, so a trailing placeholder is not taken as the last piece.
                        do
                        {
                            // lstIdx starts at 1, so the first read is the last slot. If every
                            // slot has both stations at 0, the index runs past the array start and
                            // the read throws, which the outer catch reports.
                            lSE = mySubEnt[myCntSE - lstIdx];
                            lstIdx += 1;
                        }
                        while (lSE.StartStation == 0 && lSE.EndStation == 0);
                        // The trailing fill is only drawn when the last piece ends before the
                        // alignment end.
                        if (lSE.EndStation != lastSubEnt.EndStation)
                        {
                            // Example: the last piece ends at 4000 at 70 and the alignment ends at
                            // 4500. Then SE_Max_Start = 500, and with ACCELERATION 0.8 the end
                            // speed is √(4900 + 800) ≈ 75.5 before the cap.
                            SE_Max_Start = lastSubEnt.EndStation - lSE.EndStation;
                            if (RECALCULATEDS)
                            {
                                if (lSE.AlignementType == AlignmentSubEntityType.Arc)
                                {
                                    // In this fill, SE_Max_Radius is the speed at the last piece's
                                    // end and SE_Max_Systart is the speed reached at the alignment
                                    // end, the reverse of the lead-in roles.
                                    SE_Max_Radius = calcolaVP(lSE.Radius, ROAD_CLASS);
                                }
                                else
                                {
                                    SE_Max_Radius = calcolaVP(0, ROAD_CLASS);
                                }
                            }
                            else
                            {
                                SE_Max_Radius = calcolaDesignSpeed(lSE.EndStation);
                            }
                            // This is the same √(v² + 2·a·s) rule, now for the distance from the
                            // last piece to the alignment end, capped by the design speed there.
                            SE_Max_Systart = Math.Sqrt(SE_Max_Radius * SE_Max_Radius + 2 * ACCELERATION * SE_Max_Start);
                            // This cap is also read before the knobs are replaced, at the end
                            // station of the last sub-entity.
                            double desSpMax = calcolaDesignSpeed(lastSubEnt.EndStation);
                            if (SE_Max_Systart > desSpMax) SE_Max_Systart = desSpMax;

                            Autodesk.AutoCAD.Geometry.Point2d SE_Max_Point1 = new Autodesk.AutoCAD.Geometry.Point2d(lSE.EndStation, SE_Max_Radius);
                            Autodesk.AutoCAD.Geometry.Point2d SE_Max_Point2 = new Autodesk.AutoCAD.Geometry.Point2d(lastSubEnt.EndStation, SE_Max_Systart);

                            // The trailing tangent runs from the last piece's end to the alignment
                            // end. Its end height is the reached speed after the cap.
                            SE_Max_Ent = m_SpeedProfile.Entities.AddFixedTangent(SE_Max_Point1, SE_Max_Point2);
                        }

                        // All existing design speeds are removed before the profile is written
                        // back, so stale knobs don't survive.
                        while (m_Alignment.DesignSpeeds.Count > 0) { m_Alignment.DesignSpeeds.Remove(0); }

                        // One knob is written at each profile entity's start station, with that
                        // entity's start value as the speed.
                        foreach (ProfileEntity a in m_SpeedProfile.Entities)
                        {
                            // The profile's y values are speeds, so each entity's StartElevation
                            // is written as the knob value. Example: a flat tangent from 1200 to
                            // 2500 at 70 gives a knob at 1200 with value 70, and the entity
                            // starting at 2500 gives the next knob.
                            try
                            {
                                // A station that is already present throws, and the first value
                                // written for that station is kept.
                                m_Alignment.DesignSpeeds.Add(a.StartStation, a.StartElevation);
                            }
                            catch (SystemException)
                            {
                                //la manopola è già presente
                            }

                            // The closing knob is added only for an entity ending within 0.1 of
                            // the alignment end, so the final speed is also set.
                            if (Math.Abs(a.EndStation - m_Alignment.EndingStation) < 0.1)
                            {
                                // The 0.1 tolerance absorbs rounding between the last entity's end
                                // and EndingStation. An entity ending farther from the end adds no
                                // closing knob.
                                try
                                {
                                    // EndElevation is the speed at the entity's end. For the
                                    // trailing-fill tangent it is the capped speed computed above,
                                    // provided its end lies within 0.1 of EndingStation.
                                    m_Alignment.DesignSpeeds.Add(a.EndStation, a.EndElevation);
                                }
                                catch (SystemException)
                                {
                                    //la manopola è già presente
                                }
                            }
                        }
                    }

                    //se non devo ricalcolare la velocità

                    else
                    {
                        // This draws a tangent between each pair of consecutive existing knobs. It
                        // needs at least two knobs, and nothing is written back to the alignment.
                        for (int ii = 1; ii < m_Alignment.DesignSpeeds.Count; ii++)
                        {
                            // Knobs are joined in collection order, index ii − 1 to ii. With zero
                            // or one knob the loop does not run, and the profile stays empty after
                            // the earlier Clear.
                            DesignSpeed a = m_Alignment.DesignSpeeds[ii - 1];
                            DesignSpeed b = m_Alignment.DesignSpeeds[ii];
                            // The tangent is passed the earlier knob first and the later one
                            // second.
                            Autodesk.AutoCAD.Geometry.Point2d c = new Autodesk.AutoCAD.Geometry.Point2d(a.Station, a.Value);
                            Autodesk.AutoCAD.Geometry.Point2d d = new Autodesk.AutoCAD.Geometry.Point2d(b.Station, b.Value);
                            // Example: knobs (0, 50), (800, 70) and (1500, 70) give two tangents,
                            // 0–800 rising from 50 to 70 and 800–1500 flat at 70.
                            ProfileTangent e = m_SpeedProfile.Entities.AddFixedTangent(c, d);
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                // Convert.ToChar(10) appends a line feed so the next command-line message starts
                // on its own line. Nothing is rolled back here, so keeping or discarding the
                // partial changes is left to the caller's transaction.
                m_Editor.WriteMessage("Errore creazione diagramma Velocità (" + ex.Message + ")" + Convert.ToChar(10));
            }
        }
    }
}
