/*
 * Builds lists of arc and line pieces of the alignment in m_Alignment on either side of a station,
 * creates a profile style, and reads and writes a tag in the alignment's xdata. recuperaNextSubEnt
 * keeps what lies after finStation and recuperaPreviousSubEnt what lies before iniStation. Both
 * cut each arc or line at the alignment's design-speed stations unless the shared RECALCULATEDS
 * flag is set, and hand the trailing piece to aggiungiSubEnt. CreateProfileStyle and
 * WriteObjectXDATA work inside the top transaction of m_TransactionManager, which must already be
 * open, and neither commits it. WriteObjectXDATA and ReadObjectXDATA share the "C3DCKIT"
 * application name and the "T=" prefix.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel.Design;
using System.Xml.Serialization;
using System.Runtime.Remoting.Lifetime;
using Autodesk;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Aec.ApplicationServices;
using Autodesk.Aec;
using Autodesk.Aec.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Exception = System.Exception;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        //tratti
        public myAlignmentSubEntity[] recuperaNextSubEnt(double iniStation, double finStation, bool ricalcola)
        {
            // The result grows by one slot per candidate piece through Array.Resize. A slot stays
            // null when its piece has zero length, so callers must skip null entries.
            myAlignmentSubEntity[] resAlignmentSubEntities = new myAlignmentSubEntity[0];
            // Entities are walked in the order given by EntityAfter, from FirstEntity to
            // LastEntity. The result therefore follows that order, not station order.
            int id = m_Alignment.Entities.FirstEntity;
            // The walk ends only when id is set to -1, which happens after the entity whose id
            // equals LastEntity has been processed.
            while (id != -1)
            {
                // The entity is looked up by id on every pass, so id must always hold a value
                // taken from FirstEntity or EntityAfter.
                AlignmentEntity aEntity = m_Alignment.Entities.EntityAtId(id);
                // One entity can hold several sub-entities, and the cutting below works on each
                // one separately, so a single entity can add pieces from each of its arcs and
                // lines.
                for (int k = 0; k < aEntity.SubEntityCount; k++)
                {
                    // Each sub-entity carries its own StartStation and EndStation, and every test
                    // below compares these with finStation and the design-speed stations.
                    AlignmentSubEntity subEnt = aEntity[k];
                    // Spiral sub-entities are never collected. Only arcs and lines reach the
                    // result.
                    if (subEnt.SubEntityType != AlignmentSubEntityType.Spiral)
                    {
                        // When RECALCULATEDS is set, design-speed points are ignored. A whole
                        // sub-entity is then taken only if it starts at or after finStation.
                        if (!RECALCULATEDS)
                        {
                            // passato turns true as soon as any design-speed station lies on this
                            // sub-entity. It decides below whether the tail goes through
                            // aggiungiSubEnt or the sub-entity is judged whole.
                            bool passato = false;
                            // prossimaStazione holds the left end of the current design-speed
                            // slice. It starts at the sub-entity start and moves to each
                            // design-speed station that lies on this sub-entity, in turn.
                            double prossimaStazione = subEnt.StartStation;
                            double Stazione = subEnt.EndStation;

                            // Slicing depends on DesignSpeeds being in ascending station order.
                            // With stations 100, 150 and 250, an arc from 120 to 200 is cut at
                            // 150 into 120-150 and 150-200.
                            for (int i=0;i<m_Alignment.DesignSpeeds.Count; i++)
                            {
                                // Both ends are inclusive. A design-speed station that falls
                                // exactly on a shared boundary counts for both neighbouring
                                // sub-entities.
                                if (subEnt.StartStation <= m_Alignment.DesignSpeeds[i].Station && subEnt.EndStation >= m_Alignment.DesignSpeeds[i].Station)
                                {
                                    // The flag is set before the range tests, so a design-speed
                                    // station on the sub-entity turns off the whole-piece branch
                                    // even when none of the slices is kept.
                                    passato = true;
                                    // Both ends of the slice are at or past finStation, so the
                                    // slice from prossimaStazione to the design-speed station is
                                    // kept whole.
                                    if (prossimaStazione >= finStation && m_Alignment.DesignSpeeds[i].Station >= finStation)
                                    {
                                        
                                        // Arcs copy Radius and Clockwise from the sub-entity.
                                        // Lines get the fixed values Radius 0 and Clockwise true,
                                        // so readers of the result tell the two apart by
                                        // AlignementType, not by those fields.
                                        switch (subEnt.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                                // A SystemException raised inside is caught and
                                                // ignored. That slice is then left out and the walk
                                                // goes on with the next design-speed station.
                                                try
                                                {
                                                    // Only slices with positive length are added. If the
                                                    // design-speed station is not past the slice start,
                                                    // nothing is resized for this pass.
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        // The slice starts at prossimaStazione, which is
                                                        // either the sub-entity's StartStation or the
                                                        // previous design-speed station on it, and ends at
                                                        // the current design-speed station.
                                                        mySub.StartStation = prossimaStazione;
                                                        mySub.EndStation = m_Alignment.DesignSpeeds[i].Station;
                                                        mySub.Radius = arc.Radius;
                                                        mySub.Clockwise = arc.Clockwise;
                                                        // AlignementType is what tells an arc piece from a
                                                        // line piece, because a line piece also carries a
                                                        // Clockwise value.
                                                        mySub.AlignementType = AlignmentSubEntityType.Arc;
                                                        // A zero-length slice leaves a null slot, because
                                                        // the array has already been resized by this point.
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                // break leaves only the switch. The design-speed
                                                // loop goes on with the next station.
                                                break;
                                            case AlignmentSubEntityType.Line:
                                                AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                                try
                                                {
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        mySub.StartStation = prossimaStazione;
                                                        mySub.EndStation = m_Alignment.DesignSpeeds[i].Station;
                                                        mySub.Clockwise = true;
                                                        mySub.Radius = 0;
                                                        mySub.AlignementType = AlignmentSubEntityType.Line;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                        }
                                    }
                                    else if (prossimaStazione < finStation && m_Alignment.DesignSpeeds[i].Station > finStation)
                                    {
                                        // This branch is reached when the slice starts before
                                        // finStation but its design-speed station lies past it, so
                                        // the slice is cut to begin at finStation. With an arc
                                        // from 120 to 200, design speeds at 150 and 190 and
                                        // finStation 170: at 150 neither test holds and nothing is
                                        // added, at 190 the piece 170-190 is added, and the tail
                                        // 190-200 follows through aggiungiSubEnt. A slice that
                                        // ends at or before finStation matches neither branch and
                                        // is left out.
                                        switch (subEnt.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                                try
                                                {
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        // finStation replaces prossimaStazione as the start,
                                                        // which drops the part of the slice that lies before
                                                        // finStation.
                                                        mySub.StartStation = finStation;
                                                        mySub.EndStation = m_Alignment.DesignSpeeds[i].Station;
                                                        mySub.Radius = arc.Radius;
                                                        mySub.Clockwise = arc.Clockwise;
                                                        mySub.AlignementType = AlignmentSubEntityType.Arc;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                            case AlignmentSubEntityType.Line:
                                                AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                                try
                                                {
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        // The line piece is clipped the same way as the arc
                                                        // piece, so it also begins at finStation.
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        mySub.StartStation = finStation;
                                                        mySub.EndStation = m_Alignment.DesignSpeeds[i].Station;
                                                        mySub.Clockwise = true;
                                                        mySub.Radius = 0;
                                                        mySub.AlignementType = AlignmentSubEntityType.Line;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                        }
                                    }
                                }
                                // The slice start moves forward only to a design-speed station
                                // on this sub-entity, so no slice starts before it.
                                if (subEnt.StartStation <= m_Alignment.DesignSpeeds[i].Station && subEnt.EndStation >= m_Alignment.DesignSpeeds[i].Station)
                                    prossimaStazione = m_Alignment.DesignSpeeds[i].Station;
                            }
                            // The piece after the last design-speed station runs to the end of
                            // the sub-entity, clipped at finStation.
                            if (passato)
                            {
                                // With an arc from 120 to 200, a single design speed at 150 and
                                // finStation 100, the loop adds 120-150 and this step adds
                                // 150-200. When the last design-speed station equals EndStation,
                                // the call gets equal ends and aggiungiSubEnt adds nothing.
                                if (prossimaStazione >= finStation)
                                    aggiungiSubEnt(ref resAlignmentSubEntities, subEnt, prossimaStazione, subEnt.EndStation);
                                else if (subEnt.EndStation > finStation)
                                    aggiungiSubEnt(ref resAlignmentSubEntities, subEnt, finStation, subEnt.EndStation);
                            }
                            // No design-speed station lies on this sub-entity, so it is taken
                            // whole, but only if it lies entirely after finStation. A piece that
                            // straddles finStation is dropped in this branch.
                            if (!passato)
                            {
                                if (subEnt.StartStation >= finStation)
                                {
                                    // Pieces keep the sub-entity's own stations with no clipping.
                                    // A line from 150 to 250 with finStation 200 and no
                                    // design-speed station on it is not returned at all.
                                    switch (subEnt.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                            try
                                            {
                                                // The array grows before the StartStation !=
                                                // EndStation test, so a zero-length sub-entity still
                                                // takes a slot here and leaves it null.
                                                Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                mySub.StartStation = subEnt.StartStation;
                                                mySub.EndStation = subEnt.EndStation;
                                                mySub.Radius = arc.Radius;
                                                mySub.Clockwise = arc.Clockwise;
                                                mySub.AlignementType = AlignmentSubEntityType.Arc;
                                                if (mySub.StartStation != mySub.EndStation)
                                                    resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                        case AlignmentSubEntityType.Line:
                                            AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                            try
                                            {
                                                // A whole line piece takes the sub-entity's own
                                                // stations together with the fixed line values.
                                                Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                mySub.StartStation = subEnt.StartStation;
                                                mySub.EndStation = subEnt.EndStation;
                                                mySub.Clockwise = true;
                                                mySub.Radius = 0;
                                                mySub.AlignementType = AlignmentSubEntityType.Line;
                                                if (mySub.StartStation != mySub.EndStation)
                                                    resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // With RECALCULATEDS set, the design-speed stations are never read, so
                            // each arc or line is judged whole by its StartStation alone. For
                            // finStation 200, an arc from 200 to 260 is kept whole, while a line
                            // from 180 to 230 is not kept at all.
                            if (subEnt.StartStation >= finStation)
                            {
                                switch (subEnt.SubEntityType)
                                {
                                    case AlignmentSubEntityType.Arc:
                                        AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                        try
                                        {
                                            // As in the no-design-speed branch, the slot is added
                                            // before the zero-length test.
                                            Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                            myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                            mySub.StartStation = subEnt.StartStation;
                                            mySub.EndStation = subEnt.EndStation;
                                            mySub.Radius = arc.Radius;
                                            mySub.Clockwise = arc.Clockwise;
                                            mySub.AlignementType = AlignmentSubEntityType.Arc;
                                            if (mySub.StartStation != mySub.EndStation)
                                                resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                        }
                                        catch (System.SystemException ex)
                                        {

                                        }
                                        break;
                                    case AlignmentSubEntityType.Line:
                                        AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                        try
                                        {
                                            // Whole lines are stored here exactly as in the
                                            // no-design-speed branch.
                                            Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                            myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                            mySub.StartStation = subEnt.StartStation;
                                            mySub.EndStation = subEnt.EndStation;
                                            mySub.Clockwise = true;
                                            mySub.Radius = 0;
                                            mySub.AlignementType = AlignmentSubEntityType.Line;
                                            if (mySub.StartStation != mySub.EndStation)
                                                resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                        }
                                        catch (System.SystemException ex)
                                        {

                                        }
                                        break;
                                }
                            }
                        }
                    }
                }
                // Iteration stops at LastEntity rather than relying on EntityAfter for the tail.
                if (aEntity.EntityId != m_Alignment.Entities.LastEntity)
                {
                    // The next id comes from EntityAfter, so entities are visited in chain order
                    // until LastEntity has been handled.
                    id = aEntity.EntityAfter;
                }
                else
                {
                    // Setting -1 is the only way out of the while loop.
                    id = -1;
                }
            }
            // The array is never null. It may be empty, and it may hold null entries left by
            // zero-length pieces.
            return resAlignmentSubEntities;
        }
        /// <summary>
        /// Mirror of recuperaNextSubEnt for the stretch before iniStation. It keeps the same walk
        /// order, null slots for zero-length pieces, skipping of spirals, and the RECALCULATEDS
        /// switch. finStation and ricalcola are not read here.
        /// </summary>
        public myAlignmentSubEntity[] recuperaPreviousSubEnt(double iniStation, double finStation, bool ricalcola)
        {
            // Pieces are collected in walk order, so the result lists the stretch before
            // iniStation starting from the alignment's first entity.
            myAlignmentSubEntity[] resAlignmentSubEntities = new myAlignmentSubEntity[0];
            // Entities are walked from FirstEntity exactly as in recuperaNextSubEnt.
            int id = m_Alignment.Entities.FirstEntity;
            while (id != -1)
            {
                // Each entity is fetched by id, as in recuperaNextSubEnt.
                AlignmentEntity aEntity = m_Alignment.Entities.EntityAtId(id);
                // Every sub-entity of the entity is handled on its own.
                for (int k = 0; k < aEntity.SubEntityCount; k++)
                {
                    AlignmentSubEntity subEnt = aEntity[k];
                    // Spirals are skipped here too, so only arcs and lines can reach the result.
                    if (subEnt.SubEntityType != AlignmentSubEntityType.Spiral)
                    {
                        if (!RECALCULATEDS)
                        {
                            // passato again records whether any design-speed station lies on the
                            // sub-entity, and chooses between the sliced path and the whole-piece
                            // path.
                            bool passato = false;
                            double prossimaStazione = subEnt.StartStation;
                            double Stazione = subEnt.EndStation;

                            // Slices run between consecutive design-speed stations on the
                            // sub-entity. A station lower than the previous one fails the
                            // DesignSpeeds[i].Station > prossimaStazione tests and adds no slice
                            // for that step.
                            for (int i = 0; i < m_Alignment.DesignSpeeds.Count; i++)
                            {
                                // Both ends are inclusive, as in recuperaNextSubEnt, so a station
                                // on a shared boundary counts for both neighbouring sub-entities.
                                if (subEnt.StartStation <= m_Alignment.DesignSpeeds[i].Station && subEnt.EndStation >= m_Alignment.DesignSpeeds[i].Station)
                                {
                                    passato = true;
                                    // Both ends of the slice are at or before iniStation, so the
                                    // slice is kept whole.
                                    if (prossimaStazione <= iniStation && m_Alignment.DesignSpeeds[i].Station <= iniStation)
                                    {

                                        switch (subEnt.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                                try
                                                {
                                                    // Only a slice with positive length is added.
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        // Start and end come straight from the slice,
                                                        // because the slice lies wholly at or before
                                                        // iniStation.
                                                        mySub.StartStation = prossimaStazione;
                                                        mySub.EndStation = m_Alignment.DesignSpeeds[i].Station;
                                                        mySub.Radius = arc.Radius;
                                                        mySub.Clockwise = arc.Clockwise;
                                                        mySub.AlignementType = AlignmentSubEntityType.Arc;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                            case AlignmentSubEntityType.Line:
                                                AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                                try
                                                {
                                                    // This is the same positive-length test as in the
                                                    // arc case.
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        mySub.StartStation = prossimaStazione;
                                                        mySub.EndStation = m_Alignment.DesignSpeeds[i].Station;
                                                        mySub.Clockwise = true;
                                                        mySub.Radius = 0;
                                                        mySub.AlignementType = AlignmentSubEntityType.Line;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                        }
                                    }
                                    else if (prossimaStazione < iniStation && m_Alignment.DesignSpeeds[i].Station > iniStation)
                                    {
                                        // This branch is reached when the slice starts before
                                        // iniStation and its design-speed station lies past it, so
                                        // the slice is cut to end at iniStation. With an arc from
                                        // 120 to 200, design speeds at 150 and 190 and iniStation
                                        // 170: at 150 the piece 120-150 is added whole, at 190 the
                                        // piece 150-170 is added, and the tail from 190 lies past
                                        // iniStation and is skipped.
                                        switch (subEnt.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                                try
                                                {
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        mySub.StartStation = prossimaStazione;
                                                        // iniStation replaces the design-speed station as
                                                        // the end, which drops the part of the slice past
                                                        // iniStation.
                                                        mySub.EndStation = iniStation;
                                                        mySub.Radius = arc.Radius;
                                                        mySub.Clockwise = arc.Clockwise;
                                                        mySub.AlignementType = AlignmentSubEntityType.Arc;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                            case AlignmentSubEntityType.Line:
                                                AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                                try
                                                {
                                                    if (m_Alignment.DesignSpeeds[i].Station > prossimaStazione)
                                                    {
                                                        Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                        myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                        // The line piece is cut at iniStation just like the
                                                        // arc piece.
                                                        mySub.StartStation = prossimaStazione;
                                                        mySub.EndStation = iniStation;
                                                        mySub.Clockwise = true;
                                                        mySub.Radius = 0;
                                                        mySub.AlignementType = AlignmentSubEntityType.Line;
                                                        if (mySub.StartStation != mySub.EndStation)
                                                            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                                    }
                                                }
                                                catch (System.SystemException ex)
                                                {

                                                }
                                                break;
                                        }
                                    }
                                }
                                // The next slice starts at this design-speed station.
                                if (subEnt.StartStation <= m_Alignment.DesignSpeeds[i].Station && subEnt.EndStation >= m_Alignment.DesignSpeeds[i].Station)
                                    prossimaStazione = m_Alignment.DesignSpeeds[i].Station;
                            }
                            // The piece after the last design-speed station runs to the end of
                            // the sub-entity, clipped at iniStation.
                            if (passato)
                            {
                                // With an arc from 120 to 200, a single design speed at 150 and
                                // iniStation 170, the loop adds 120-150 and this step adds 150-170
                                // through the else branch. A sub-entity that ends at or before
                                // iniStation gets its tail up to EndStation instead.
                                if (subEnt.EndStation <= iniStation)
                                    aggiungiSubEnt(ref resAlignmentSubEntities, subEnt, prossimaStazione, subEnt.EndStation);
                                else if (prossimaStazione < iniStation)
                                    aggiungiSubEnt(ref resAlignmentSubEntities, subEnt, prossimaStazione, iniStation);
                            }
                            // A sub-entity with no design-speed station on it is taken whole only
                            // if it ends at or before iniStation. A piece that straddles
                            // iniStation is dropped in this branch.
                            if (!passato)
                            {
                                if (subEnt.EndStation <= iniStation)
                                {
                                    // An arc from 100 to 180 with iniStation 170 and no
                                    // design-speed station on it is left out entirely.
                                    switch (subEnt.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                            try
                                            {
                                                Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                // Whole pieces keep the sub-entity's own stations,
                                                // and no clipping happens here.
                                                mySub.StartStation = subEnt.StartStation;
                                                mySub.EndStation = subEnt.EndStation;
                                                mySub.Radius = arc.Radius;
                                                mySub.Clockwise = arc.Clockwise;
                                                mySub.AlignementType = AlignmentSubEntityType.Arc;
                                                if (mySub.StartStation != mySub.EndStation)
                                                    resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                        case AlignmentSubEntityType.Line:
                                            AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                            try
                                            {
                                                Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                                myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                                mySub.StartStation = subEnt.StartStation;
                                                mySub.EndStation = subEnt.EndStation;
                                                mySub.Clockwise = true;
                                                mySub.Radius = 0;
                                                mySub.AlignementType = AlignmentSubEntityType.Line;
                                                if (mySub.StartStation != mySub.EndStation)
                                                    resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // With RECALCULATEDS set, each arc or line is kept whole only if it
                            // ends at or before iniStation, and the design-speed stations are not
                            // read.
                            if (subEnt.EndStation <= iniStation)
                            {
                                switch (subEnt.SubEntityType)
                                {
                                    case AlignmentSubEntityType.Arc:
                                        AlignmentSubEntityArc arc = ((AlignmentSubEntityArc)subEnt);
                                        try
                                        {
                                            // As in the other whole-piece branches, the slot is
                                            // added before the zero-length test.
                                            Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                            myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                            mySub.StartStation = subEnt.StartStation;
                                            mySub.EndStation = subEnt.EndStation;
                                            mySub.Radius = arc.Radius;
                                            mySub.Clockwise = arc.Clockwise;
                                            mySub.AlignementType = AlignmentSubEntityType.Arc;
                                            if (mySub.StartStation != mySub.EndStation)
                                                resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                        }
                                        catch (System.SystemException ex)
                                        {

                                        }
                                        break;
                                    case AlignmentSubEntityType.Line:
                                        AlignmentSubEntityLine lin = ((AlignmentSubEntityLine)subEnt);
                                        try
                                        {
                                            Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
                                            myAlignmentSubEntity mySub = new myAlignmentSubEntity();
                                            mySub.StartStation = subEnt.StartStation;
                                            mySub.EndStation = subEnt.EndStation;
                                            mySub.Clockwise = true;
                                            mySub.Radius = 0;
                                            mySub.AlignementType = AlignmentSubEntityType.Line;
                                            if (mySub.StartStation != mySub.EndStation)
                                                resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
                                        }
                                        catch (System.SystemException ex)
                                        {

                                        }
                                        break;
                                }
                            }
                        }
                    }
                }
                // The same LastEntity test as in recuperaNextSubEnt ends the walk.
                if (aEntity.EntityId != m_Alignment.Entities.LastEntity)
                {
                    // EntityAfter gives the next entity in chain order.
                    id = aEntity.EntityAfter;
                }
                else
                {
                    // This is the only exit from the while loop.
                    id = -1;
                }
            }
            // The array is never null. It may be empty or hold null entries.
            return resAlignmentSubEntities;
        }

        /// <summary>
        /// Appends one piece from start to end to the array passed by reference, and copies the
        /// radius and direction from subEnt when it is an arc. Unlike the inline blocks above, the
        /// array grows only after the piece has passed the length test, so this helper never leaves
        /// a null slot.
        /// </summary>
        private static void aggiungiSubEnt(ref myAlignmentSubEntity[] resAlignmentSubEntities, AlignmentSubEntity subEnt, double start, double end)
        {
            // Equal or reversed ends add nothing. One example is start 200 and end 200, which
            // occurs when the last design-speed station is the sub-entity's EndStation.
            if (end <= start) { return; }
            // The piece is built in full before the array grows.
            myAlignmentSubEntity mySub = new myAlignmentSubEntity();
            mySub.StartStation = start;
            mySub.EndStation = end;
            // Any non-arc type is written as a line. The callers pass only arcs and lines, because
            // spirals are filtered out earlier.
            if (subEnt.SubEntityType == AlignmentSubEntityType.Arc)
            {
                // The cast holds because the type was checked just above.
                AlignmentSubEntityArc arc = (AlignmentSubEntityArc)subEnt;
                mySub.Radius = arc.Radius;
                mySub.Clockwise = arc.Clockwise;
                mySub.AlignementType = AlignmentSubEntityType.Arc;
            }
            else
            {
                // These are the same fixed line values the inline blocks use, so pieces from both
                // paths look alike.
                mySub.Radius = 0;
                mySub.Clockwise = true;
                mySub.AlignementType = AlignmentSubEntityType.Line;
            }
            // Array.Resize copies into a new array each time, and the ref parameter hands that new
            // array back to the caller.
            Array.Resize(ref resAlignmentSubEntities, resAlignmentSubEntities.Length + 1);
            resAlignmentSubEntities[resAlignmentSubEntities.Length - 1] = mySub;
        }

        //crea stile profilo
        public bool CreateProfileStyle()
        {
            // The method returns false only when a style named PROFILE_STYLE_NAME already exists.
            // Both a successful creation and any SystemException caught below end in true.
            try
            {
                // This uses the already open top transaction, which stays open for the caller to
                // commit. It is never committed here.
                Transaction tr = m_TransactionManager.TopTransaction;
                {
                    // The collection is fetched once and used both for the name lookup and for
                    // adding the new style.
                    ProfileStyleCollection ProfileStyles = m_CivilDoc.Styles.ProfileStyles;

                    // id starts as ObjectId.Null and profileStyle as null. Both get real values
                    // only on the creation path.
                    ObjectId id = ObjectId.Null;
                    ProfileStyle profileStyle = null;

                    // The indexer throws for a missing name. The catch turns that into
                    // ObjectId.Null, so "not found" and "lookup failed" are treated the same way.
                    try
                    {
                        id = ProfileStyles[PROFILE_STYLE_NAME];
                    }
                    catch (System.SystemException ex)
                    {
                        id = ObjectId.Null;
                    }

                    if (id != ObjectId.Null)
                    {
                        // An existing style is left untouched, and false tells the caller nothing
                        // was created. Any failure after this point is still reported with true.
                        return false; //lo stile esiste già
                    }

                    // Add creates the style under PROFILE_STYLE_NAME and returns its id. The style
                    // is then opened for write through the top transaction so that its display
                    // styles can be changed.
                    id = ProfileStyles.Add(PROFILE_STYLE_NAME);
                    profileStyle = (ProfileStyle)tr.GetObject(id, OpenMode.ForWrite);
                    // SymmetricalParabola gets a fixed colour index, linetype scale 200 and
                    // visibility. The components below only get a colour, so their other settings
                    // stay as Add created them.
                    DisplayStyle dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.SymmetricalParabola);

                    // FromColorIndex with ColorMethod.ByColor gives each component an explicit
                    // index colour instead of one inherited from its layer or block.
                    Autodesk.AutoCAD.Colors.Color color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 140);
                    dStyle.Color = color;
                    // Linetype scale 200 is applied to this component only.
                    dStyle.LinetypeScale = 200;
                    dStyle.Visible = true;
                    // dStyle is reused for each component, and every setting goes to the object
                    // returned by the latest GetDisplayStyleProfile call.
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.ParabolicCurveExtensions);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 140);
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.LineExtensions);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 190);
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.Line);
                    // colRitorno and colAndataCorsia must convert to a short that is a valid
                    // colour index. A failed conversion lands in the outer catch, after the style
                    // has already been added.
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, Convert.ToInt16(colRitorno));
                    dStyle.Color = color;
                    // colAndataCorsia drives the asymmetrical parabola component, while colRitorno
                    // drives the line component above.
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.AsymmetricalParabola);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, Convert.ToInt16(colAndataCorsia));
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.CircularCurveExtensions);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 130);
                    // Circular curve extensions get a fixed index, like the first three
                    // components.
                    dStyle.Color = color;
                    //profilocurva
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.Curve);
                    // The curve component also gets a fixed colour index.
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 110);
                    dStyle.Color = color;
                    // Convert.ToChar(10) is a line feed, which ends the command-line message.
                    m_Editor.WriteMessage("Stile profilo creato!" + Convert.ToChar(10).ToString());
                } // The transaction stays with the caller
            }
            catch (System.SystemException ex)
            {
                // The message is the only trace of the failure, and the method then falls through
                // to return true.
                m_Editor.WriteMessage("Errore creazione stile profilo!" + Convert.ToChar(10).ToString());
            }

            // This line is reached both after creation and after any caught failure.
            return true;
        }

        /// <summary>
        /// The method registers the C3DCKIT application name first, because xdata can only be
        /// attached under a registered name. The whole xdata of the axis is then replaced with a
        /// single "T=" entry. An empty tipo is stored as "T=".
        /// </summary>
        public bool WriteObjectXDATA(string tipo)
        {
            // TopTransaction must already be open. The RegAppTable change and any new record join
            // it and are saved only when it is committed.
            Transaction myT = m_TransactionManager.TopTransaction;
            {
                //gestione xdata
                RegAppTable rat = myT.GetObject(m_Database.RegAppTableId, OpenMode.ForWrite) as RegAppTable;
                // Has prevents a second record with the same name, so repeated calls register
                // C3DCKIT only once.
                if (!rat.Has("C3DCKIT"))
                {
                    // A new RegAppTableRecord needs only its Name before it is added to the table.
                    RegAppTableRecord ratr = new RegAppTableRecord();
                    ratr.Name = "C3DCKIT";
                    rat.Add(ratr);
                    // AddNewlyCreatedDBObject ties the new record to the transaction, so the
                    // record is committed or aborted along with it.
                    myT.AddNewlyCreatedDBObject(ratr, true);
                }
                // rb is not used. The previous C3DCKIT xdata is overwritten, not merged.
                ResultBuffer rb = m_Alignment.GetXDataForApplication("C3DCKIT");
                // Group code 1001 names the application and must come before its data, and 1000
                // holds the string. For tipo "X" the stored string is "T=X".
                TypedValue[] tvs = new TypedValue[]{
  new TypedValue(1001, "C3DCKIT"),
  new TypedValue(1000, "T=" + tipo)
};
                m_Alignment.XData = new ResultBuffer(tvs);
            }
            // No path in the method returns false. A failure would reach the caller as an
            // exception.
            return true;
        }
        /// <summary>
        /// The method returns the text after the first "T=" value in the axis's C3DCKIT xdata. It
        /// returns an empty string when there is no such xdata or no value starting with "T=".
        /// </summary>
        public string ReadObjectXDATA()
        {
            // A missing C3DCKIT group, a group with no "T=" value and a stored empty tipo all
            // return the same empty string, so callers cannot tell them apart.
            string tipo = "";
            // Only the C3DCKIT group is requested, and a null buffer means the alignment carries
            // no data under that name.
            ResultBuffer rb = m_Alignment.GetXDataForApplication("C3DCKIT");
            if (rb != null)
            {
                TypedValue[] tvs = rb.AsArray();
                // The 1001 entry, the application name "C3DCKIT", never starts with "T=", so only
                // the tag entry can match.
                foreach (TypedValue tv in rb)
                {
                    // ToString lets values of any type be tested, and the first value that begins
                    // with "T=" wins.
                    if (tv.Value.ToString().StartsWith("T="))
                    {
                        // Substring(2) drops the two-character prefix, so "T=X", as written by
                        // WriteObjectXDATA("X"), reads back as "X".
                        tipo = tv.Value.ToString().Substring(2);
                        // Any later "T=" values are ignored.
                        break;
                    }
                }
            }
            return tipo;
        }
    }
}
