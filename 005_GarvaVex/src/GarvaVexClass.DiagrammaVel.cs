using System;
using System.Windows.Forms;
using Autodesk.AutoCAD.Customization;
using Inte = Autodesk.AutoCAD.Internal;

#if (ACAD2023)
using Autodesk.AutoCAD.Colors;
#endif
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.Civil.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        public void diagrammaVel(string tipoCalcolo)
        {
            myAlignmentSubEntity newSubEnt = new myAlignmentSubEntity(), nodeSubEnt = new myAlignmentSubEntity();
            try
            {
                //Creazione Profilo Velocità
                Transaction m_Transaction = m_TransactionManager.TopTransaction;
                {
                    PROFILE_NAME = m_Alignment.Name;
                    ObjectIdCollection profileIds = m_Alignment.GetProfileIds();
                    Profile speedProfile = null;
                    ObjectId idvel = ObjectId.Null;
                    foreach (ObjectId idprofile in profileIds)
                    {
                        speedProfile = m_Transaction.GetObject(idprofile, OpenMode.ForRead) as Profile;
                        if (speedProfile.Name == PROFILE_NAME + " - velocità")
                        {
                            idvel = idprofile;
                            break;
                        }
                        speedProfile = null;
                    }
                    if (speedProfile == null)
                    {
                        string ProfileLayer = m_Alignment.Layer;
                        idvel = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - velocità", m_CivilDoc, m_Alignment.Name, ProfileLayer, PROFILE_STYLE_NAME, PROFILE_LABELSET_NAME);
                    }
                    m_SpeedProfile = m_Transaction.GetObject(idvel, OpenMode.ForWrite) as Profile;
                    m_SpeedProfile.Entities.Clear();

                    //Attivazione DesignCheck
                    try
                    {
                        m_SpeedProfile.DesignSpeedBased = true;
                        m_SpeedProfile.DesignCheckSetName = PROFILE_STYLE_NAME;
                        m_SpeedProfile.UseDesignCheckSet = true;
                    }
                    catch (SystemException ex)
                    {
                        m_Editor.WriteMessage("Errore assegnazione Design Check " +
                            "("+ex.Message+")"+'\n');
                    }

                    if (RECALCULATEDS)
                    {
                        int entityId = m_Alignment.Entities.FirstEntity;
                        int newCounter = 0, counter = 0;
                        myAlignmentSubEntity[] newSubEnts = new myAlignmentSubEntity[0];
                        myAlignmentSubEntity[] nextSubEnts = new myAlignmentSubEntity[0];
                        myAlignmentSubEntity[] prevSubEnts = new myAlignmentSubEntity[0];
                        myAlignmentSubEntity nextSubEnt, prevSubEnt;
                        AlignmentSubEntity subEnt0 = null;
                        AlignmentSubEntity subEnt00 = null;
                        double newSpeed = -1, prevSpeed = -1, nextSpeed = -1;
                        string elType = "";

                        while (entityId != -1)
                        {
                            AlignmentEntity entity = m_Alignment.Entities.EntityAtId(entityId);
                            int noOfSubEntities = entity.SubEntityCount;
                            for (int subEntCounter = 0; subEntCounter < noOfSubEntities; subEntCounter++)
                            {
                                AlignmentSubEntity subEnt = entity[subEntCounter];
                                elType = "";
                                if (subEnt0 == null)
                                {
                                    subEnt0 = subEnt;
                                }
                                subEnt00 = subEnt;
                                if (subEnt.SubEntityType == AlignmentSubEntityType.Spiral)
                                {
                                    continue;
                                }


                                //Verifico presenza NODO
                                double newSSta = entity[subEntCounter].StartStation;
                                double newESta = entity[subEntCounter].EndStation;
                                AlignmentSubEntity newEnt = entity[subEntCounter];
                                if (!RECALCULATEDS)
                                {
                                    bool isANodo = false;
                                    for (int nodiCounter = 0; nodiCounter < m_Alignment.DesignSpeeds.Count; nodiCounter++)
                                    {
                                        if (newSSta <= m_Alignment.DesignSpeeds[nodiCounter].Station && newESta >= m_Alignment.DesignSpeeds[nodiCounter].Station)
                                        {
                                            isANodo = true;
                                            newSubEnt.Radius = -1;
                                            newSubEnt.RadiusIn = -1;
                                            newSubEnt.StartStation = 0;
                                            newSubEnt.EndStation = 0;
                                            newSubEnt.AlignementType = AlignmentSubEntityType.Spiral;
                                            newSubEnt.Clockwise = true;

                                            switch (newEnt.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    {
                                                        AlignmentSubEntityArc subEntLast = (AlignmentSubEntityArc)newEnt;
                                                        try
                                                        {
                                                            if (m_Alignment.DesignSpeeds[nodiCounter].Station > newSSta)
                                                            {
                                                                Array.Resize(ref newSubEnts, newCounter + 1);
                                                                newSubEnt = new myAlignmentSubEntity();
                                                                newSubEnt.StartStation = newSSta;
                                                                newSubEnt.EndStation = m_Alignment.DesignSpeeds[nodiCounter].Station;
                                                                newSubEnt.Radius = subEntLast.Radius;
                                                                newSubEnt.Clockwise = subEntLast.Clockwise;
                                                                newSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                            }
                                                        }
                                                        catch (SystemException)
                                                        {
                                                            goto default;
                                                        }
                                                        goto default;
                                                    }
                                                case AlignmentSubEntityType.Line:
                                                    {
                                                        AlignmentSubEntityLine subEntLast = (AlignmentSubEntityLine)newEnt;
                                                        try
                                                        {
                                                            if (m_Alignment.DesignSpeeds[nodiCounter].Station > newSSta)
                                                            {
                                                                Array.Resize(ref newSubEnts, newCounter + 1);
                                                                newSubEnt = new myAlignmentSubEntity()
                                                                {
                                                                    StartStation = newSSta,
                                                                    EndStation = m_Alignment.DesignSpeeds[nodiCounter].Station,
                                                                    Clockwise = true,
                                                                    Radius = 0,
                                                                    AlignementType = AlignmentSubEntityType.Line
                                                                };
                                                            }
                                                        }
                                                        catch (SystemException)
                                                        {
                                                            goto default;
                                                        }
                                                        goto default;
                                                    }
                                                case AlignmentSubEntityType.Spiral:
                                                default:
                                                    {
                                                        newSSta = m_Alignment.DesignSpeeds[nodiCounter].Station;
                                                        double subEnd0 = -1, subEnd00 = -1;
                                                        //Prima Ricerca succ a SubEntità
                                                        if (newSubEnt.Radius != -1)
                                                        {
                                                            nextSubEnts = recuperaNextSubEnt(newSubEnt.StartStation, newSubEnt.EndStation, RECALCULATEDS);
                                                            if (nextSubEnts.Length != 0)
                                                            {
                                                                newSpeed = calcolaDesignSpeed((newSubEnt.StartStation + newSubEnt.EndStation) / 2);
                                                                for (int nextSubEntCounter = 0; nextSubEntCounter < nextSubEnts.Length; nextSubEntCounter++)
                                                                {
                                                                    nextSubEnt = nextSubEnts[nextSubEntCounter];
                                                                    nextSpeed = calcolaDesignSpeed((nextSubEnt.StartStation + nextSubEnt.EndStation) / 2);
                                                                    if (nextSpeed < newSpeed)
                                                                    {
                                                                        double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, newSpeed, nextSpeed);
                                                                        double dV = Math.Abs((newSpeed - nextSpeed) * ((newSpeed + nextSpeed) / 2) / (1 * ACCELERATION));
                                                                        double distance = nextSubEnt.StartStation - newSubEnt.EndStation;
                                                                        if (dV > distance)
                                                                        {
                                                                            //Cambio DesignSpeed
                                                                            if (subEnd0 == -1)
                                                                            {
                                                                                subEnd0 = nextSubEnt.StartStation - dV;
                                                                            }
                                                                            else
                                                                            {
                                                                                subEnd0 = Math.Min(nextSubEnt.StartStation - dV, subEnd0);
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            //Ricerca Precedente a SubEntità
                                                            prevSubEnts = recuperaPreviousSubEnt(newSubEnt.StartStation, newSubEnt.EndStation, RECALCULATEDS);
                                                            if (prevSubEnts.Length != 0)
                                                            {
                                                                newSpeed = calcolaDesignSpeed((newSubEnt.StartStation + newSubEnt.EndStation) / 2);
                                                                for (int prevSubEntCounter = 0; prevSubEntCounter < prevSubEnts.Length; prevSubEntCounter++)
                                                                {
                                                                    prevSubEnt = prevSubEnts[prevSubEntCounter];
                                                                    prevSpeed = calcolaDesignSpeed((prevSubEnt.StartStation + prevSubEnt.EndStation) / 2);
                                                                    if (prevSpeed < newSpeed)
                                                                    {
                                                                        double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevSpeed, newSpeed);
                                                                        double dV = Math.Abs((prevSpeed - newSpeed) * ((prevSpeed + newSpeed) / 2) / (1 * ACCELERATION));
                                                                        double distance = newSubEnt.StartStation - prevSubEnt.EndStation;
                                                                        if (dV > distance)
                                                                        {
                                                                            //Cambio DesignSpeed
                                                                            if (subEnd00 == -1)
                                                                            {
                                                                                subEnd00 = prevSubEnt.EndStation + dV;
                                                                            }
                                                                            else
                                                                            {
                                                                                subEnd00 = Math.Max(prevSubEnt.EndStation + dV, subEnd00);
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            if (subEnd0 != -1 || subEnd00 != -1)
                                                            {
                                                                if (newSubEnt.AlignementType == AlignmentSubEntityType.Line)
                                                                {
                                                                    double newSSta0 = -1, newESta00 = -1;
                                                                    if (subEnd00 != -1)
                                                                    {
                                                                        newSSta0 = subEnd00;
                                                                    }
                                                                    else
                                                                    {
                                                                        newSSta0 = newSubEnt.StartStation;
                                                                    }
                                                                    if (subEnd0 != -1)
                                                                    {
                                                                        newESta00 = subEnd0;
                                                                    }
                                                                    else
                                                                    {
                                                                        newESta00 = newSubEnt.EndStation;
                                                                    }
                                                                    try
                                                                    {
                                                                        if (newESta00 > newSSta0)
                                                                        {
                                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                                            myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                                            addSubEnt.StartStation = newSSta0;
                                                                            addSubEnt.EndStation = newESta00;
                                                                            addSubEnt.Radius = 0;
                                                                            addSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                                            addSubEnt.Clockwise = true;
                                                                            newSubEnts[newCounter] = addSubEnt;
                                                                            newCounter++;
                                                                        }
                                                                    }
                                                                    catch (SystemException)
                                                                    {
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    double newSSta1 = -1, newESta1 = -1;
                                                                    if (subEnd00 != -1)
                                                                    {
                                                                        newSSta1 = subEnd00;
                                                                    }
                                                                    else
                                                                    {
                                                                        newSSta1 = newSubEnt.StartStation;
                                                                    }
                                                                    if (subEnd0 != -1)
                                                                    {
                                                                        newESta1 = subEnd0;
                                                                    }
                                                                    else
                                                                    {
                                                                        newESta1 = newSubEnt.EndStation;
                                                                    }
                                                                    if (newESta1 > newSSta1)
                                                                    {
                                                                        try
                                                                        {
                                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                                            myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                                            addSubEnt.StartStation = newSSta1;
                                                                            addSubEnt.EndStation = newESta1;
                                                                            addSubEnt.Radius = newSubEnt.Radius;
                                                                            addSubEnt.Clockwise = newSubEnt.Clockwise;
                                                                            addSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                                            newSubEnts[newCounter] = addSubEnt;
                                                                            newCounter++;
                                                                        }
                                                                        catch (SystemException)
                                                                        {
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (newSubEnt.AlignementType == AlignmentSubEntityType.Line)
                                                                {
                                                                    try
                                                                    {
                                                                        Array.Resize(ref newSubEnts, newCounter + 1);
                                                                        myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                                        addSubEnt.StartStation = newSubEnt.StartStation;
                                                                        addSubEnt.EndStation = newSubEnt.EndStation;
                                                                        addSubEnt.Clockwise = true;
                                                                        addSubEnt.Radius = 0;
                                                                        addSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                                        newSubEnts[newCounter] = addSubEnt;
                                                                        newCounter++;
                                                                    }
                                                                    catch (SystemException)
                                                                    {
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    try
                                                                    {
                                                                        Array.Resize(ref newSubEnts, newCounter + 1);
                                                                        myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                                        addSubEnt.StartStation = newSubEnt.StartStation;
                                                                        addSubEnt.EndStation = newSubEnt.EndStation;
                                                                        addSubEnt.Radius = newSubEnt.Radius;
                                                                        addSubEnt.Clockwise = newSubEnt.Clockwise;
                                                                        addSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                                        newSubEnts[newCounter] = addSubEnt;
                                                                        newCounter++;
                                                                    }
                                                                    catch (SystemException)
                                                                    {
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        break;
                                                    }
                                            }
                                        }
                                    }
                                    if (!isANodo)
                                    {
                                        double subEnd0 = -1, subEnd00 = -1;
                                        //Primi due passaggi per cambio Design Speed
                                        //Prima Ricerca succ a SubEntità
                                        nextSubEnts = recuperaNextSubEnt(subEnt.StartStation, subEnt.EndStation, RECALCULATEDS);
                                        if (nextSubEnts.Length != 0)
                                        {
                                            newSpeed = calcolaDesignSpeed((subEnt.StartStation + subEnt.EndStation) / 2);
                                            for (int nextSubEntCounter = 0; nextSubEntCounter < nextSubEnts.Length; nextSubEntCounter++)
                                            {
                                                nextSubEnt = nextSubEnts[nextSubEntCounter];
                                                nextSpeed = calcolaDesignSpeed((nextSubEnt.StartStation + nextSubEnt.EndStation) / 2);
                                                if (nextSpeed < newSpeed)
                                                {
                                                    double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, newSpeed, nextSpeed);
                                                    double dV = Math.Abs((newSpeed - nextSpeed) * ((newSpeed + nextSpeed) / 2) / (1 * ACCELERATION));
                                                    double distance = nextSubEnt.StartStation - subEnt.EndStation;
                                                    if (dV > distance)
                                                    {
                                                        //Cambio DesignSpeed
                                                        if (subEnd00 == -1)
                                                        {
                                                            subEnd00 = nextSubEnt.StartStation - dV;
                                                        }
                                                        else
                                                        {
                                                            subEnd00 = Math.Min(nextSubEnt.StartStation - dV, subEnd00);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        //Ricerca Precedente a SubEntità
                                        prevSubEnts = recuperaPreviousSubEnt(subEnt.StartStation, subEnt.EndStation, RECALCULATEDS);
                                        if (prevSubEnts.Length != 0)
                                        {
                                            newSpeed = calcolaDesignSpeed((subEnt.StartStation + subEnt.EndStation) / 2);
                                            for (int prevSubEntCounter = 0; prevSubEntCounter < prevSubEnts.Length; prevSubEntCounter++)
                                            {
                                                prevSubEnt = prevSubEnts[prevSubEntCounter];
                                                prevSpeed = calcolaDesignSpeed((prevSubEnt.StartStation + prevSubEnt.EndStation) / 2);
                                                if (prevSpeed < newSpeed)
                                                {
                                                    double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevSpeed, newSpeed);
                                                    double dV = Math.Abs((prevSpeed - newSpeed) * ((prevSpeed + newSpeed) / 2) / (1 * ACCELERATION));
                                                    double distance = subEnt.StartStation - prevSubEnt.EndStation;
                                                    if (dV > distance)
                                                    {
                                                        //Cambio DesignSpeed
                                                        if (subEnd0 == -1)
                                                        {
                                                            subEnd0 = prevSubEnt.EndStation + dV;
                                                        }
                                                        else
                                                        {
                                                            subEnd0 = Math.Max(prevSubEnt.EndStation + dV, subEnd0);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        if (subEnd0 != -1 || subEnd00 != -1)
                                        {
                                            if (subEnt.SubEntityType == AlignmentSubEntityType.Line)
                                            {
                                                double newSSta0 = -1, newESta00 = -1;
                                                if (subEnd0 != -1)
                                                {
                                                    newSSta0 = subEnd0;
                                                }
                                                else
                                                {
                                                    newSSta0 = subEnt.StartStation;
                                                }
                                                if (subEnd00 != -1)
                                                {
                                                    newESta00 = subEnd00;
                                                }
                                                else
                                                {
                                                    newESta00 = subEnt.EndStation;
                                                }
                                                try
                                                {
                                                    if (newESta00 > newSSta0)
                                                    {
                                                        Array.Resize(ref newSubEnts, newCounter + 1);
                                                        newSubEnt = new myAlignmentSubEntity();
                                                        newSubEnt.StartStation = newSSta0;
                                                        newSubEnt.EndStation = newESta00;
                                                        newSubEnt.Radius = 0;
                                                        newSubEnt.Clockwise = true;
                                                        newSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                        newSubEnts[newCounter] = newSubEnt;
                                                        newCounter++;
                                                    }
                                                }
                                                catch (SystemException)
                                                {
                                                }
                                            }
                                            else
                                            {
                                                double newSSta0 = -1, newESta00 = -1;
                                                if (subEnd0 != -1)
                                                {
                                                    newSSta0 = subEnd0;
                                                }
                                                else
                                                {
                                                    newSSta0 = subEnt.StartStation;
                                                }
                                                if (subEnd00 != -1)
                                                {
                                                    newESta00 = subEnd00;
                                                }
                                                else
                                                {
                                                    newESta00 = subEnt.EndStation;
                                                }
                                                try
                                                {
                                                    if (newESta00 > newSSta0)
                                                    {
                                                        Array.Resize(ref newSubEnts, newCounter + 1);
                                                        newSubEnt = new myAlignmentSubEntity();
                                                        newSubEnt.StartStation = newSSta0;
                                                        newSubEnt.EndStation = newESta00;
                                                        newSubEnt.Radius = ((AlignmentSubEntityArc)subEnt).Radius;
                                                        newSubEnt.Clockwise = ((AlignmentSubEntityArc)subEnt).Clockwise;
                                                        newSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                        newSubEnts[newCounter] = newSubEnt;
                                                        newCounter++;
                                                    }
                                                }
                                                catch (SystemException)
                                                {
                                                }
                                            }


                                        }
                                        //Caso Senza Nodi
                                        else
                                        {
                                            if (subEnt.SubEntityType == AlignmentSubEntityType.Line)
                                            {
                                                try
                                                {
                                                    Array.Resize(ref newSubEnts, newCounter + 1);
                                                    newSubEnt = new myAlignmentSubEntity();
                                                    newSubEnt.StartStation = subEnt.StartStation;
                                                    newSubEnt.EndStation = subEnt.EndStation;
                                                    newSubEnt.Clockwise = true;
                                                    newSubEnt.Radius = 0;
                                                    newSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                    newSubEnts[newCounter] = newSubEnt;
                                                    newCounter++;
                                                }
                                                catch (SystemException)
                                                {
                                                }
                                            }
                                            else
                                            {
                                                try
                                                {
                                                    Array.Resize(ref newSubEnts, newCounter + 1);
                                                    newSubEnt = new myAlignmentSubEntity();
                                                    newSubEnt.StartStation = subEnt.StartStation;
                                                    newSubEnt.EndStation = subEnt.EndStation;
                                                    newSubEnt.Radius = ((AlignmentSubEntityArc)subEnt).Radius;
                                                    newSubEnt.Clockwise = ((AlignmentSubEntityArc)subEnt).Clockwise;
                                                    newSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                    newSubEnts[newCounter] = newSubEnt;
                                                    newCounter++;
                                                }
                                                catch (SystemException)
                                                {
                                                }
                                            }
                                        }
                                    }
                                    //SecondoCiclo gestione Nodi
                                    else
                                    {
                                        nodeSubEnt.Radius = -1;
                                        nodeSubEnt.RadiusIn = -1;
                                        nodeSubEnt.StartStation = 0;
                                        nodeSubEnt.EndStation = 0;
                                        nodeSubEnt.AlignementType = AlignmentSubEntityType.Spiral;
                                        nodeSubEnt.Clockwise = true;
                                        switch (newEnt.SubEntityType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                {
                                                    AlignmentSubEntityArc subEntLast = (AlignmentSubEntityArc)newEnt;
                                                    try
                                                    {
                                                        if (newESta > newSSta)
                                                        {
                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                            nodeSubEnt = new myAlignmentSubEntity();
                                                            nodeSubEnt.StartStation = newSSta;
                                                            nodeSubEnt.EndStation = newESta;
                                                            //Valutazione Velocità
                                                            nodeSubEnt.Radius = subEntLast.Radius;
                                                            nodeSubEnt.Clockwise = subEntLast.Clockwise;
                                                            nodeSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                        }
                                                        goto default;
                                                    }
                                                    catch (SystemException)
                                                    {
                                                        goto default;
                                                    }
                                                }
                                            case AlignmentSubEntityType.Line:
                                                {
                                                    AlignmentSubEntityLine subEntLast = (AlignmentSubEntityLine)newEnt;
                                                    try
                                                    {
                                                        if (newESta > newSSta)
                                                        {
                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                            nodeSubEnt = new myAlignmentSubEntity()
                                                            {
                                                                StartStation = newSSta,
                                                                EndStation = newESta,
                                                                Clockwise = true,
                                                                Radius = 0,
                                                                AlignementType = AlignmentSubEntityType.Line
                                                            };
                                                        }
                                                        goto default;
                                                    }
                                                    catch (SystemException)
                                                    {
                                                        goto default;
                                                    }
                                                }
                                            case AlignmentSubEntityType.Spiral:
                                            default:
                                                double subEnd0 = -1, subEnd00 = -1;
                                                //Se elemento è un Nodo procedo oltre
                                                if (nodeSubEnt.Radius == -1)
                                                {
                                                    break;
                                                }
                                                //Prima Ricerca succ a SubEntità
                                                nextSubEnts = recuperaNextSubEnt(nodeSubEnt.StartStation, nodeSubEnt.EndStation, RECALCULATEDS);
                                                if (nextSubEnts.Length != 0)
                                                {
                                                    newSpeed = calcolaDesignSpeed((nodeSubEnt.StartStation + nodeSubEnt.EndStation) / 2);
                                                    for (int nextSubEntCounter = 0; nextSubEntCounter < nextSubEnts.Length; nextSubEntCounter++)
                                                    {
                                                        nextSubEnt = nextSubEnts[nextSubEntCounter];
                                                        nextSpeed = calcolaDesignSpeed((nextSubEnt.StartStation + nextSubEnt.EndStation) / 2);
                                                        if (nextSpeed < newSpeed)
                                                        {
                                                            double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, newSpeed, nextSpeed);
                                                            double dV = Math.Abs((newSpeed - nextSpeed) * ((newSpeed + nextSpeed) / 2) / (1 * ACCELERATION));
                                                            double distance = nextSubEnt.StartStation - nodeSubEnt.EndStation;
                                                            if (dV > distance)
                                                            {
                                                                if (subEnd00 == -1)
                                                                {
                                                                    subEnd00 = nextSubEnt.StartStation - dV;
                                                                }
                                                                else
                                                                {
                                                                    subEnd00 = Math.Min(nextSubEnt.StartStation - dV, subEnd00);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                //Ricerca Precedente a SubEntità
                                                prevSubEnts = recuperaPreviousSubEnt(nodeSubEnt.StartStation, nodeSubEnt.EndStation, RECALCULATEDS);
                                                if (prevSubEnts.Length != 0)
                                                {
                                                    newSpeed = calcolaDesignSpeed((nodeSubEnt.StartStation + nodeSubEnt.EndStation) / 2);
                                                    for (int prevSubEntCounter = 0; prevSubEntCounter < prevSubEnts.Length; prevSubEntCounter++)
                                                    {
                                                        prevSubEnt = prevSubEnts[prevSubEntCounter];
                                                        prevSpeed = calcolaDesignSpeed((prevSubEnt.StartStation + prevSubEnt.EndStation) / 2);
                                                        if (prevSpeed < newSpeed)
                                                        {
                                                            double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevSpeed, newSpeed);
                                                            double dV = Math.Abs((prevSpeed - newSpeed) * ((prevSpeed + newSpeed) / 2) / (1 * ACCELERATION));
                                                            double distance = nodeSubEnt.StartStation - prevSubEnt.EndStation;
                                                            if (dV > distance)
                                                            {
                                                                if (subEnd0 == -1)
                                                                {
                                                                    subEnd0 = prevSubEnt.EndStation + dV;
                                                                }
                                                                else
                                                                {
                                                                    subEnd0 = Math.Max(prevSubEnt.EndStation + dV, subEnd0);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                if (subEnd0 != -1 || subEnd00 != -1)
                                                {
                                                    if (nodeSubEnt.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        double newSSta0 = -1, newESta00 = -1;
                                                        if (subEnd0 != -1)
                                                        {
                                                            newSSta0 = subEnd0;
                                                        }
                                                        else
                                                        {
                                                            newSSta0 = nodeSubEnt.StartStation;
                                                        }
                                                        if (subEnd00 != -1)
                                                        {
                                                            newESta00 = subEnd00;
                                                        }
                                                        else
                                                        {
                                                            newESta00 = nodeSubEnt.EndStation;
                                                        }
                                                        try
                                                        {
                                                            if (newESta00 > newSSta0)
                                                            {
                                                                Array.Resize(ref newSubEnts, newCounter + 1);
                                                                myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                                addSubEnt.StartStation = newSSta0;
                                                                addSubEnt.EndStation = newESta00;
                                                                addSubEnt.Radius = 0;
                                                                addSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                                addSubEnt.Clockwise = true;
                                                                newSubEnts[newCounter] = addSubEnt;
                                                                newCounter++;
                                                            }
                                                        }
                                                        catch (SystemException)
                                                        {
                                                        }
                                                    }
                                                    else
                                                    {
                                                        double newSSta0 = -1, newESta00 = -1;
                                                        if (subEnd0 != -1)
                                                        {
                                                            newSSta0 = subEnd0;
                                                        }
                                                        else
                                                        {
                                                            newSSta0 = nodeSubEnt.StartStation;
                                                        }
                                                        if (subEnd00 != -1)
                                                        {
                                                            newESta00 = subEnd00;
                                                        }
                                                        else
                                                        {
                                                            newESta00 = nodeSubEnt.EndStation;
                                                        }
                                                        if (newESta00 > newSSta0)
                                                        {
                                                            try
                                                            {
                                                                Array.Resize(ref newSubEnts, newCounter + 1);
                                                                myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                                addSubEnt.StartStation = newSSta0;
                                                                addSubEnt.EndStation = newESta00;
                                                                addSubEnt.Radius = nodeSubEnt.Radius;
                                                                addSubEnt.Clockwise = nodeSubEnt.Clockwise;
                                                                addSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                                newSubEnts[newCounter] = addSubEnt;
                                                                newCounter++;
                                                            }
                                                            catch (SystemException)
                                                            {
                                                            }
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (nodeSubEnt.AlignementType == AlignmentSubEntityType.Line)
                                                    {
                                                        try
                                                        {
                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                            myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                            addSubEnt.StartStation = nodeSubEnt.StartStation;
                                                            addSubEnt.EndStation = nodeSubEnt.EndStation;
                                                            addSubEnt.Clockwise = true;
                                                            addSubEnt.Radius = 0;
                                                            addSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                            newSubEnts[newCounter] = addSubEnt;
                                                            newCounter++;
                                                        }
                                                        catch (SystemException)
                                                        {
                                                        }
                                                    }
                                                    else
                                                    {
                                                        try
                                                        {
                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                            myAlignmentSubEntity addSubEnt = new myAlignmentSubEntity();
                                                            addSubEnt.StartStation = nodeSubEnt.StartStation;
                                                            addSubEnt.EndStation = nodeSubEnt.EndStation;
                                                            addSubEnt.Radius = nodeSubEnt.Radius;
                                                            addSubEnt.Clockwise = nodeSubEnt.Clockwise;
                                                            addSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                            newSubEnts[newCounter] = addSubEnt;
                                                            newCounter++;
                                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                                            newSubEnts[newCounter].Radius = -1;
                                                            newSubEnts[newCounter].RadiusIn = -1;
                                                            newCounter++;
                                                        }
                                                        catch (SystemException)
                                                        {
                                                        }
                                                    }
                                                }
                                                break;
                                        }
                                    }
                                    continue;
                                }

                                //Valutazione per elementi precedenti e successivi a SubEntità
                                //Vel Trans Prima
                                double subEndPrev0 = -1, subEndPrev00 = -1;

                                //Prima calcolo Successivo
                                nextSubEnts = recuperaNextSubEnt(subEnt.StartStation, subEnt.EndStation, RECALCULATEDS);
                                elType = "";
                                if (nextSubEnts.Length != 0)
                                {
                                    double nextRadius = 0;
                                    switch (subEnt.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            {
                                                nextRadius = ((AlignmentSubEntityArc)subEnt).Radius;
                                                break;
                                            }
                                        case AlignmentSubEntityType.Line:
                                            {
                                                nextRadius = 0;
                                                if (entityId == m_Alignment.Entities.FirstEntity && subEntCounter == 0)
                                                {
                                                    elType = "P";
                                                }
                                                else if (entityId == m_Alignment.Entities.LastEntity && subEntCounter == noOfSubEntities - 1)
                                                {
                                                    elType = "U";
                                                }
                                                break;
                                            }
                                    }
                                    newSpeed = calcolaVP(nextRadius, ROAD_CLASS, tipoCalcolo, elType);
                                    elType = "";
                                    for (int nextSubEntCounter = 0; nextSubEntCounter < nextSubEnts.Length; nextSubEntCounter++)
                                    {
                                        nextSubEnt = nextSubEnts[nextSubEntCounter];
                                        nextRadius = 0;
                                        switch (nextSubEnt.AlignementType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                {
                                                    nextRadius = nextSubEnt.Radius;
                                                    break;
                                                }
                                            case AlignmentSubEntityType.Line:
                                                {
                                                    nextRadius = 0;
                                                    if (nextSubEntCounter == nextSubEnts.Length - 1 && entity.EntityAfter == m_Alignment.Entities.LastEntity)
                                                    {
                                                        elType = "U";
                                                    }
                                                    break;
                                                }
                                            default:
                                                break;
                                        }
                                        nextSpeed = calcolaVP(nextRadius, ROAD_CLASS, tipoCalcolo, elType);
                                        if (nextSpeed < newSpeed)
                                        {
                                            double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, newSpeed, nextSpeed);
                                            double dV = Math.Abs((newSpeed - nextSpeed) * ((newSpeed + nextSpeed) / 2) / (1 * ACCELERATION));
                                            double distance = nextSubEnt.StartStation - subEnt.EndStation;
                                            if (dV > distance)
                                            {
                                                if (subEndPrev00 == -1)
                                                {
                                                    subEndPrev00 = nextSubEnt.StartStation - dV;
                                                }
                                                else
                                                {
                                                    subEndPrev00 = Math.Min(nextSubEnt.StartStation - dV, subEndPrev00);
                                                }
                                            }
                                        }
                                    }
                                }
                                //Poi Calcolo Precedente
                                prevSubEnts = recuperaPreviousSubEnt(subEnt.StartStation, subEnt.EndStation, RECALCULATEDS);
                                elType = "";
                                if (prevSubEnts.Length != 0)
                                {
                                    double prevRadius = 0;
                                    switch (subEnt.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            {
                                                prevRadius = ((AlignmentSubEntityArc)subEnt).Radius;
                                                break;
                                            }
                                        case AlignmentSubEntityType.Line:
                                            {
                                                prevRadius = 0;
                                                if (entityId == m_Alignment.Entities.FirstEntity && subEntCounter == 0)
                                                {
                                                    elType = "P";
                                                }
                                                else if (entityId == m_Alignment.Entities.LastEntity && subEntCounter == noOfSubEntities - 1)
                                                {
                                                    elType = "U";
                                                }
                                                break;
                                            }
                                    }
                                    newSpeed = calcolaVP(prevRadius, ROAD_CLASS, tipoCalcolo, elType);
                                    elType = "";
                                    for (int prevSubEntCounter = 0; prevSubEntCounter < prevSubEnts.Length; prevSubEntCounter++)
                                    {
                                        prevSubEnt = prevSubEnts[prevSubEntCounter];
                                        prevRadius = 0;
                                        switch (prevSubEnt.AlignementType)
                                        {
                                            case AlignmentSubEntityType.Arc:
                                                {
                                                    prevRadius = prevSubEnt.Radius;
                                                    break;
                                                }
                                            case AlignmentSubEntityType.Line:
                                                {
                                                    prevRadius = 0;
                                                    if (prevSubEntCounter == 0 && entity.EntityBefore == m_Alignment.Entities.FirstEntity)
                                                    {
                                                        elType = "P";
                                                    }
                                                    break;
                                                }
                                            default:
                                                break;
                                        }
                                        prevSpeed = calcolaVP(prevRadius, ROAD_CLASS, tipoCalcolo, elType);
                                        if (prevSpeed < newSpeed)
                                        {
                                            double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, prevSpeed, newSpeed);
                                            double dV = Math.Abs((prevSpeed - newSpeed) * ((prevSpeed + newSpeed) / 2) / (1 * ACCELERATION));
                                            double distance = subEnt.StartStation - prevSubEnt.EndStation;
                                            if (dV > distance)
                                            {
                                                if (subEndPrev0 == -1)
                                                {
                                                    subEndPrev0 = prevSubEnt.EndStation + dV;
                                                }
                                                else
                                                {
                                                    subEndPrev0 = Math.Max(prevSubEnt.EndStation + dV, subEndPrev0);
                                                }
                                            }
                                        }
                                    }
                                }
                                //Costruzione dei nuovi elementi
                                if (subEndPrev0 != -1 || subEndPrev00 != -1)
                                {
                                    if (subEnt.SubEntityType == AlignmentSubEntityType.Line)
                                    {
                                        double newSSta0 = -1, newESta00 = -1;
                                        if (subEndPrev0 != -1)
                                        {
                                            newSSta0 = subEndPrev0;
                                        }
                                        else
                                        {
                                            newSSta0 = subEnt.StartStation;
                                        }
                                        if (subEndPrev00 != -1)
                                        {
                                            newESta00 = subEndPrev00;
                                        }
                                        else
                                        {
                                            newESta00 = subEnt.EndStation;
                                        }
                                        try
                                        {
                                            if (newESta00 > newSSta0)
                                            {
                                                Array.Resize(ref newSubEnts, newCounter + 1);
                                                newSubEnt = new myAlignmentSubEntity();
                                                newSubEnt.id = entityId;
                                                newSubEnt.subId = subEntCounter;
                                                newSubEnt.StartStation = newSSta0;
                                                newSubEnt.EndStation = newESta00;
                                                newSubEnt.Radius = 0;
                                                newSubEnt.Clockwise = true;
                                                newSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                                newSubEnts[newCounter] = newSubEnt;
                                                newCounter++;
                                            }
                                        }
                                        catch (SystemException)
                                        {
                                        }
                                    }
                                    else
                                    {
                                        double newSSta0 = -1, newESta00 = -1;
                                        if (subEndPrev0 != -1)
                                        {
                                            newSSta0 = subEndPrev0;
                                        }
                                        else
                                        {
                                            newSSta0 = subEnt.StartStation;
                                        }
                                        if (subEndPrev00 != -1)
                                        {
                                            newESta00 = subEndPrev00;
                                        }
                                        else
                                        {
                                            newESta00 = subEnt.EndStation;
                                        }
                                        if (newESta00 > newSSta0)
                                        {
                                            try
                                            {
                                                Array.Resize(ref newSubEnts, newCounter + 1);
                                                newSubEnt = new myAlignmentSubEntity();
                                                newSubEnt.id = entityId;
                                                newSubEnt.subId = subEntCounter;
                                                newSubEnt.StartStation = newSSta0;
                                                newSubEnt.EndStation = newESta00;
                                                newSubEnt.Radius = ((AlignmentSubEntityArc)subEnt).Radius;
                                                newSubEnt.Clockwise = ((AlignmentSubEntityArc)subEnt).Clockwise;
                                                newSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                                newSubEnts[newCounter] = newSubEnt;
                                                newCounter++;
                                            }
                                            catch (SystemException)
                                            {
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    if (subEnt.SubEntityType == AlignmentSubEntityType.Line)
                                    {
                                        try
                                        {
                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                            newSubEnt = new myAlignmentSubEntity();
                                            newSubEnt.id = entityId;
                                            newSubEnt.subId = subEntCounter;
                                            newSubEnt.StartStation = subEnt.StartStation;
                                            newSubEnt.EndStation = subEnt.EndStation;
                                            newSubEnt.Clockwise = true;
                                            newSubEnt.Radius = 0;
                                            newSubEnt.AlignementType = AlignmentSubEntityType.Line;
                                            newSubEnts[newCounter] = newSubEnt;
                                            newCounter++;
                                        }
                                        catch (SystemException)
                                        {
                                        }
                                    }
                                    else
                                    {
                                        try
                                        {
                                            Array.Resize(ref newSubEnts, newCounter + 1);
                                            newSubEnt = new myAlignmentSubEntity();
                                            newSubEnt.id = entityId;
                                            newSubEnt.subId = subEntCounter;
                                            newSubEnt.StartStation = subEnt.StartStation;
                                            newSubEnt.EndStation = subEnt.EndStation;
                                            newSubEnt.Radius = ((AlignmentSubEntityArc)subEnt).Radius;
                                            newSubEnt.Clockwise = ((AlignmentSubEntityArc)subEnt).Clockwise;
                                            newSubEnt.AlignementType = AlignmentSubEntityType.Arc;
                                            newSubEnts[newCounter] = newSubEnt;
                                            newCounter++;
                                        }
                                        catch (SystemException)
                                        {
                                        }
                                    }
                                }
                            }
                            if (entity.EntityId != m_Alignment.Entities.LastEntity)
                            {
                                entityId = entity.EntityAfter;
                            }
                            else
                            {
                                entityId = -1;
                            }


                        }
                        //0.1.8.03 Costruzione Diagramma Velocità rispetto Nuova Configurazione, come verifica di chiusura

                        counter = newSubEnts.Length;
                        int aa = 0;
                        myAlignmentSubEntity prevEl = new myAlignmentSubEntity();
                        prevEl.id = 0;
                        prevEl.StartStation = 0;
                        prevEl.EndStation = 0;
                        prevEl.Radius = -1;
                        prevEl.RadiusIn = -1;
                        double lastSpeed = -1;
                        for (; aa < counter; aa++)
                        {
                            myAlignmentSubEntity subEnt = newSubEnts[aa];
                            int clockWise = 1;
                            if (subEnt.Radius != -1 || subEnt.RadiusIn != -1)
                            {
                                switch (subEnt.AlignementType)
                                {
                                    case AlignmentSubEntityType.Arc:
                                        {
                                            myAlignmentSubEntity subEntLast = subEnt;
                                            if (subEntLast.Clockwise == false)
                                            {
                                                clockWise = -1;
                                            }
                                            double el_0_r;
                                            if (!Double.IsInfinity(subEntLast.Radius))
                                            {
                                                el_0_r = 1 / subEntLast.Radius * magnitudo * clockWise;
                                            }
                                            else
                                            {
                                                el_0_r = 0;
                                            }
                                            Point2d subEnd1 = new Point2d(subEnt.StartStation, el_0_r);
                                            Point2d subEnd2 = new Point2d(subEnt.EndStation, el_0_r);
                                            double newVp;
                                            if (RECALCULATEDS)
                                            {
                                                newVp = calcolaVP(subEntLast.Radius, ROAD_CLASS, tipoCalcolo, "");
                                            }
                                            else
                                            {
                                                newVp = calcolaDesignSpeed(subEntLast.StartStation);
                                            }
                                            if (newVp > 0)
                                            {
                                                subEnd1 = new Point2d(subEnt.StartStation, newVp);
                                                subEnd2 = new Point2d(subEnt.EndStation, newVp);
                                                try
                                                {

                                                    m_SpeedProfile.Entities.AddFixedTangent(subEnd1, subEnd2);
                                                    if (prevEl.Radius != -1)
                                                    {
                                                        #region Transizioni
                                                        double maxVTrans = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, lastSpeed, newVp);
                                                        double dV = Math.Abs((lastSpeed - newVp) * ((newVp + lastSpeed) / 2) / (1 * ACCELERATION));
                                                        double distance = subEnt.StartStation - prevEl.EndStation;
                                                        if (verificaTransizioni(prevEl, subEnt))
                                                        {
                                                            subEnd1 = new Point2d(prevEl.EndStation, lastSpeed);
                                                            subEnd2 = new Point2d(subEnt.StartStation, newVp);
                                                            m_SpeedProfile.Entities.AddFixedTangent(subEnd1, subEnd2);
                                                        }
                                                        else
                                                        {
                                                            disegnaTransizione(distance, dV, maxVTrans, lastSpeed, newVp, subEnt.StartStation, prevEl.EndStation);
                                                        }
                                                        #endregion
                                                    }
                                                    prevEl = subEnt;
                                                    lastSpeed = newVp;
                                                }
                                                catch (SystemException)
                                                {
                                                }
                                            }

                                            break;
                                        }
                                    case AlignmentSubEntityType.Line:
                                        {
                                            myAlignmentSubEntity subEntLast = subEnt;
                                            //Velocità per Rettline
                                            if (aa == 0)
                                            {
                                                elType = "P";
                                            }
                                            else if (aa == counter - 1)
                                            {
                                                elType = "U";
                                            }
                                            else
                                            {
                                                elType="";
                                            }
                                            double newVp;
                                            if (RECALCULATEDS)
                                            {
                                                newVp = calcolaVP(0, ROAD_CLASS, tipoCalcolo, elType);
                                            }
                                            else
                                            {
                                                newVp = calcolaDesignSpeed(subEntLast.StartStation);
                                            }
                                            if (newVp > 0)
                                            {
                                                Point2d subEnd1 = new Point2d(subEnt.StartStation, newVp);
                                                Point2d subEnd2 = new Point2d(subEnt.EndStation, newVp);
                                                try
                                                {
                                                    m_SpeedProfile.Entities.AddFixedTangent(subEnd1, subEnd2);
                                                    if (prevEl.Radius != -1)
                                                    {
                                                        double newSpeed0 = calcolaVpMax(ROAD_CLASS, RECALCULATEDS, lastSpeed, newVp);
                                                        double dV = Math.Abs((lastSpeed - newVp) * ((newVp + lastSpeed) / 2) / (1 * ACCELERATION));
                                                        double distance = subEnt.StartStation - prevEl.EndStation;
                                                        disegnaTransizione(distance, dV, newSpeed0, lastSpeed, newVp, subEnt.StartStation, prevEl.EndStation);
                                                    }
                                                    prevEl = subEnt;
                                                    lastSpeed = newVp;
                                                }
                                                catch (SystemException)
                                                {
                                                }
                                            }
                                            break;
                                        }
                                }
                            }
                        }
                        double newV0 = 0, newV1 = 0, vTrans0 = 0, deltaSta = 0;
                        myAlignmentSubEntity edgeSubEnt = newSubEnts[0];
                        if (edgeSubEnt.StartStation != subEnt0.StartStation)
                        {
                            deltaSta = edgeSubEnt.StartStation - subEnt0.StartStation;
                            if (RECALCULATEDS)
                            {
                                if (edgeSubEnt.AlignementType == AlignmentSubEntityType.Arc)
                                {
                                    newV1 = calcolaVP(edgeSubEnt.Radius, ROAD_CLASS, tipoCalcolo, "");
                                }
                                else
                                {
                                    if (edgeSubEnt.AlignementType == AlignmentSubEntityType.Line)
                                    {
                                        newV1 = calcolaVP(0, ROAD_CLASS, tipoCalcolo, "P");
                                    }
                                    else { newV1 = calcolaVP(0, ROAD_CLASS, tipoCalcolo, ""); }
                                }
                            }
                            else
                            {
                                newV1 = calcolaDesignSpeed(edgeSubEnt.StartStation);
                            }
                            newV0 = Math.Sqrt(newV1 * newV1 + 2 * ACCELERATION * deltaSta);
                            vTrans0 = calcolaDesignSpeed(subEnt0.StartStation);
                            if (newV0 > vTrans0)
                            {
                                newV0 = vTrans0;
                            }
                            Point2d startPoint = new Point2d(subEnt0.StartStation, newV0);
                            Point2d endPoint = new Point2d(edgeSubEnt.StartStation, newV1);
                            m_SpeedProfile.Entities.AddFixedTangent(startPoint, endPoint);
                        }
                        int subEntCounter00 = 1;
                        while (true)
                        {
                            edgeSubEnt = newSubEnts[counter - subEntCounter00];
                            subEntCounter00++;

                            if (edgeSubEnt.StartStation == 0 && edgeSubEnt.EndStation == 0) continue;
                            break;
                        }
                        if (edgeSubEnt.EndStation != subEnt00.EndStation)
                        {
                            deltaSta = subEnt00.EndStation - edgeSubEnt.EndStation;
                            if (RECALCULATEDS)
                            {
                                if (edgeSubEnt.AlignementType == AlignmentSubEntityType.Arc)
                                {
                                    newV0 = calcolaVP(edgeSubEnt.Radius, ROAD_CLASS, tipoCalcolo, "");
                                }
                                else
                                {
                                    if (edgeSubEnt.AlignementType == AlignmentSubEntityType.Line)
                                    {
                                        newV0 = calcolaVP(edgeSubEnt.Radius, ROAD_CLASS, tipoCalcolo, "U");
                                    }
                                    else
                                    {
                                        newV0 = calcolaVP(0, ROAD_CLASS, tipoCalcolo, "");
                                    }
                                }
                            }
                            else
                            {
                                newV0 = calcolaDesignSpeed(edgeSubEnt.EndStation);
                            }
                            newV1 = Math.Sqrt(newV0 * newV0 + 2 * ACCELERATION * deltaSta);
                            double vChiu = calcolaDesignSpeed(subEnt00.EndStation);
                            if (newV1 > vChiu)
                            {
                                newV1 = vChiu;
                            }
                            Point2d startPoint = new Point2d(edgeSubEnt.EndStation, newV0);
                            Point2d endPoint = new Point2d(subEnt00.EndStation, newV1);
                            m_SpeedProfile.Entities.AddFixedTangent(startPoint, endPoint);
                        }
                        while (m_Alignment.DesignSpeeds.Count > 0)
                        {
                            m_Alignment.DesignSpeeds.Remove(0);
                        }
                        foreach (ProfileEntity item in m_SpeedProfile.Entities)
                        {
                            try
                            {
                                m_Alignment.DesignSpeeds.Add(item.StartStation, item.StartElevation);
                            }
                            catch (SystemException)
                            {
                            }
                            if (Math.Abs(item.EndStation - m_Alignment.EndingStation) < 0.1)
                            {
                                try
                                {
                                    m_Alignment.DesignSpeeds.Add(item.EndStation, item.EndElevation);
                                }
                                catch (SystemException)
                                {
                                }
                            }
                        }
                    }
                    else
                    {
                        for (int counter = 1; counter < m_Alignment.DesignSpeeds.Count; counter++)
                        {
                            DesignSpeed prevItem = m_Alignment.DesignSpeeds[counter - 1];
                            DesignSpeed item = m_Alignment.DesignSpeeds[counter];
                            Point2d point = new Point2d(item.Station, item.Value);
                            Point2d prevPoint = new Point2d(prevItem.Station, prevItem.Value);
                            m_SpeedProfile.Entities.AddFixedTangent(prevPoint, point);
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore creazione diagramma Velocità (" 
                    + ex.Message+")" + '\n');
            }
        }
	}
}
