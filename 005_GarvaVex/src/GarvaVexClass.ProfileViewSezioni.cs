// GarvaVexClass members that the part calls and that only the other version of this class
// (003_GarvaVex2024) holds: the profile view, its style, band set and profile style the speed and
// visibility diagrams make, the erasing of a view's speed and grade labels, and the corridor link
// codes and links of the sections that QuoteSezioni tables. Taken from that version, fitted to
// this part's fields.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace GarvaVex
{
    public partial class GarvaVexClass
    {
        /// <summary>
        /// Crea la vista di profilo aggiuntiva su quella di progetto.
        /// </summary>
        public bool CreateProfileView(string viewType)
        {
            // Chooses the profile and view style from viewType ("_Radius", "_Vp" or "_Speed"),
            // makes sure the view and band set styles exist, and hides that profile in the
            // alignment's other views. It then reuses or creates the view named after the type and
            // alignment, and sets its drawn profile, elevation range, style, labels and bottom
            // band. Only SystemException and its subclasses are caught; any other exception
            // reaches the caller. Every path that ends normally returns true.
            try
            {
                // Works inside a transaction the caller has already started; this method neither
                // commits nor disposes it.
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    ////////////////////////////////////////////////////////////////////////////////
                    ////////////////// selezione dello stile di vista in base al tipo //////////////
                    ////////////////////////////////////////////////////////////////////////////////
                    ObjectId prof1ID = ObjectId.Null;
                    // prof1ETOfs and prof1ESOfs become the lower and upper elevation bounds of the
                    // view, before the 20-unit margin is added.
                    double prof1ETOfs = 0.0;
                    double prof1ESOfs = 0.0;
                    string fileTemplate = "";
                    double factor = 0;
                    string profileViewStyle = "";
                    switch (viewType)
                        {
                        case "_Radius":
                            prof1ID = m_RadiusProfile.Id;
                            double rangeV = Math.Abs(m_SpeedProfile.ElevationMax - m_SpeedProfile.ElevationMin);
                            double rangeR = Math.Abs(m_RadiusProfile.ElevationMax - m_RadiusProfile.ElevationMin);
                            // Gives the radius view the same height as the speed view, centred on
                            // the radius profile. Example: speed 40..120 (range 80) and radius
                            // 100..140 (range 40) give half the difference as 20, so the bounds
                            // are 80..160, and 60..180 after the margin.
                            prof1ETOfs = m_RadiusProfile.ElevationMin - (rangeV - rangeR) / 2;
                            prof1ESOfs = m_RadiusProfile.ElevationMax + (rangeV - rangeR) / 2;
                            // PROFILE_VIEW_NAME is a shared field; the value set here stays after
                            // the call and is used to name and find the view below.
                            PROFILE_VIEW_NAME = "Diagramma raggi curvatura";
                            profileViewStyle = PROFILE_VIEW_STYLE_NAME_R;
                            factor = 1;
                            break;
                        case "_Vp":
                            prof1ID = m_VpProfile.Id;
                            prof1ETOfs = m_VpProfile.ElevationMin;
                            prof1ESOfs = m_VpProfile.ElevationMax;
                            PROFILE_VIEW_NAME = "Diagramma velocità progetto";
                            profileViewStyle = PROFILE_VIEW_STYLE_NAME_VP;
                            factor = 0.15;
                            break;
                        case "_Speed":
                            prof1ID = m_SpeedProfile.Id;
                            prof1ETOfs = m_SpeedProfile.ElevationMin;
                            prof1ESOfs = m_SpeedProfile.ElevationMax;
                            PROFILE_VIEW_NAME = "Diagramma velocità";
                            profileViewStyle = PROFILE_VIEW_STYLE_NAME_V;
                            factor = 0.15;
                            break;
                        }
                    ////////////////////////////////////////////////////////////////////////////////
                    // se non esistono gli stili relativi alle viste di profilo -> creo gli stili   //
                    ////////////////////////////////////////////////////////////////////////////////
                    if (!CreateProfileViewStyle(profileViewStyle))
                    {
                        // A false result means the style already exists, so it is neither
                        // recreated nor updated and keeps whatever settings it has.
                        m_Editor.WriteMessage("Stile profilo "+ profileViewStyle+ " esistente!" + Convert.ToChar(10));
                    }
                    if (!CreateBandStyleSet(PROFILEVIEW_BANDSET_STYLE_NAME))
                    {
                        m_Editor.WriteMessage("Stile profilo finca esistente" + Convert.ToChar(10));
                    }
                    ////////////////////////////////////////////////////////////////////////////////
                    // creo le viste di profilo                                                   //
                    ////////////////////////////////////////////////////////////////////////////////
                    //assegnazione delle viste di profilo all'asse
                    ObjectIdCollection pvIds = m_Alignment.GetProfileViewIds();
                    ObjectId pvId = ObjectId.Null;
                    ProfileView pv = null;
                    ProfileView pv1 = null;
                    foreach (ObjectId id in pvIds)
                    {
                        // Opened for write because the graph overrides of the other views may
                        // change.
                        pv1 = trans.GetObject(id, OpenMode.ForWrite) as ProfileView;

                        // Exact, case-sensitive match on "<view name> - <alignment name>"; if
                        // several views match, the last one found is used.
                        if (pv1.Name == PROFILE_VIEW_NAME + " - " + m_Alignment.Name)
                        {
                            pv = pv1;
                        }
                        else
                        {
                            // In every other view the chosen profile is switched off, so it is
                            // drawn only in its own view.
                            ProfileOverrideCollection profOver1 = pv1.GraphOverrides;
                            foreach (ProfileOverride over in profOver1)
                            {
                                if (over.ProfileId == prof1ID)
                                {
                                    over.Draw = false;
                                }
                            }
                        }
                    }
                    //creo la vista di profilo
                    bool fine = false;
                    if (pv == null)
                    {
                        //richiedo la posizione
                        if (m_position.X == 0 && m_position.Y == 0 && m_position.Z == 0)
                        {
                            PromptPointOptions options = new PromptPointOptions("\nSpecificare punto di inserimento per " + PROFILE_VIEW_NAME + " (punto basso/sinistra)");
                            PromptPointResult res = m_Editor.GetPoint(options);
                            if (res.Status == PromptStatus.OK)
                                m_position = res.Value;
                        }

                        // If the prompt was cancelled, m_position stays zero, fine stays false,
                        // and no view is created or configured, with no message.
                        if (!(m_position.X == 0 && m_position.Y == 0 && m_position.Z == 0))
                        {
                            pvId = ProfileView.Create(m_CivilDoc, PROFILE_VIEW_NAME + " - " + m_Alignment.Name, PROFILEVIEW_BANDSET_STYLE_NAME, m_Alignment.Name, m_position);
                            pv = trans.GetObject(pvId, OpenMode.ForWrite) as ProfileView;
                            fine = true;
                        }
                    }
                    else
                    {
                        fine = true;
                    }
                    if (fine)
                    {
                        //imposto il grafico della vista di profilo
                        ProfileOverrideCollection profOver = pv.GraphOverrides;
                        foreach (ProfileOverride over in profOver)
                        {
                            if (over.ProfileId != prof1ID)
                            {
                                over.Draw = false;
                            }
                            else
                            {
                                over.Draw = true;
                            }
                        }
                        // Fixes the vertical range to the bounds above plus 20 on each side, e.g.
                        // a speed profile spanning 30..110 gives a view from 10 to 130.
                        pv.ElevationRangeMode = ElevationRangeType.UserSpecified;
                        pv.ElevationMin = prof1ETOfs - 20;
                        pv.ElevationMax = prof1ESOfs + 20;
                        // Unlike the name, the description joins view name and alignment name with
                        // no separator.
                        pv.Description = PROFILE_VIEW_NAME + m_Alignment.Name;
                        pv.StyleName = profileViewStyle;

                        //modifica etichette                
                        if (viewType.Equals("_Speed"))
                        {
                            //rimozione etichette default
                            ObjectIdCollection labelIds = ProfileLineLabelGroup.GetAvailableLabelGroupIds(pv.Id, m_SpeedProfile.Id);
                            foreach (ObjectId labelId in labelIds)
                            {
                                ProfileLineLabelGroup labelGroup = trans.GetObject(labelId, OpenMode.ForWrite) as ProfileLineLabelGroup;
                                labelGroup.Erase();
                            }
                            //creazione label personalizzate
                            ObjectIdCollection pviLabelIds = ProfilePVILabelGroup.GetAvailableLabelGroupIds(pv.Id, m_SpeedProfile.Id);
                            foreach (ObjectId pviLabelId in pviLabelIds)
                            {
                                ProfilePVILabelGroup labelGroup = trans.GetObject(pviLabelId, OpenMode.ForWrite) as ProfilePVILabelGroup;
                                labelGroup.Erase();
                            }

                            ObjectId styleId = m_CivilDoc.Styles.LabelStyles.ProfileLabelStyles.GradeBreakLabelStyles[PROFILE_LABEL_VEL_NAME];
                            ProfilePVILabelGroup.Create(pv.Id, m_SpeedProfile.Id, styleId);

                            //imposto la banda sotto
                            // The item collection is a copy: changes only take effect after
                            // SetBottomBandItems writes it back.
                            ProfileViewBandItemCollection bots = pv.Bands.GetBottomBandItems();
                            foreach (ProfileViewBandItem bot in bots)
                            {
                                // Only ProfileData band items are pointed at the speed profile;
                                // other band types are left as they are.
                                if (bot.BandType == BandType.ProfileData)
                                    bot.Profile1Id = m_SpeedProfile.Id;
                            }
                            pv.Bands.SetBottomBandItems(bots);
                        }
                        //modifica etichette                
                        if (viewType.Equals("_Radius"))
                        {
                            //rimozione etichette default
                            ObjectIdCollection labelIds = ProfileLineLabelGroup.GetAvailableLabelGroupIds(pv.Id, m_RadiusProfile.Id);
                            // For the radius view only the line labels are erased; its PVI labels
                            // are kept and no custom label group is added.
                            foreach (ObjectId labelId in labelIds)
                            {
                                ProfileLineLabelGroup labelGroup = trans.GetObject(labelId, OpenMode.ForWrite) as ProfileLineLabelGroup;
                                labelGroup.Erase();
                            }
                            //imposto la banda sotto
                            ProfileViewBandItemCollection bots = pv.Bands.GetBottomBandItems();
                            foreach (ProfileViewBandItem bot in bots)
                            {
                                if (bot.BandType == BandType.ProfileData)
                                    bot.Profile1Id = m_RadiusProfile.Id;
                            }
                            pv.Bands.SetBottomBandItems(bots);
                        }
                        //modifica etichette                
                        if (viewType.Equals("_Vp"))
                        {
                            //rimozione etichette default
                            ObjectIdCollection labelIds = ProfileLineLabelGroup.GetAvailableLabelGroupIds(pv.Id, m_VpProfile.Id);
                            // The design-speed view is treated like the radius view: line labels
                            // erased, bottom ProfileData bands pointed at m_VpProfile.
                            foreach (ObjectId labelId in labelIds)
                            {
                                ProfileLineLabelGroup labelGroup = trans.GetObject(labelId, OpenMode.ForWrite) as ProfileLineLabelGroup;
                                labelGroup.Erase();
                            }
                            //imposto la banda sotto
                            ProfileViewBandItemCollection bots = pv.Bands.GetBottomBandItems();
                            foreach (ProfileViewBandItem bot in bots)
                            {
                                if (bot.BandType == BandType.ProfileData)
                                    bot.Profile1Id = m_VpProfile.Id;
                            }
                            pv.Bands.SetBottomBandItems(bots);
                        }


                        m_Editor.WriteMessage("Vista profilo creata!" + Convert.ToChar(10));
                    } // fine if fine
                } // fine trans
            }
            catch (SystemException)
            {
                // Changes made before the error remain in the caller's transaction unless the
                // caller aborts it.
                m_Editor.WriteMessage("Errore creazione vista profilo!" + Convert.ToChar(10));
            }
            return true;
        } // fine Sub

        /// <summary>
        /// Permette di creare uno stile vista di profilo
        /// </summary>
        public bool CreateProfileViewStyle(string nome)
        {
            // Returns false only when a style named nome already exists, leaving it untouched. It
            // returns true after creating the style and also after a caught error.
            try
            {
                // TopTransaction is assumed to have been opened by the caller, who keeps it.
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    ProfileViewStyleCollection collection = m_CivilDoc.Styles.ProfileViewStyles;
                    ObjectId entId = ObjectId.Null;
                    ProfileViewStyle pvStyle = null;

                    //verifico se esiste lo stile
                    try
                    {
                        // A lookup that throws leaves entId Null, which is taken as "style
                        // missing".
                        entId = collection[nome];
                    }
                    catch (SystemException)
                    {
                    }
                    if (entId != ObjectId.Null)
                    {
                        return false;
                    }
                    entId = collection.Add(nome);
                    pvStyle = trans.GetObject(entId, OpenMode.ForWrite) as ProfileViewStyle;
                    // The bottom axis gets its title and tick settings; the top axis only gets its
                    // title.
                    AxisStyle ipa = pvStyle.BottomAxis;
                    ipa.MajorTickStyle.Size = 0.010;    // tick grande
                    ipa.MajorTickStyle.Interval = 50; // tick progressive
                    ipa.TitleStyle.Text = "Stazioni";
                    ipa = pvStyle.TopAxis;
                    ipa.TitleStyle.Text = "Metri";

                    m_Editor.WriteMessage("Stile profilo " + nome + " creato!" + Convert.ToChar(10));
                }
            }
            catch (SystemException)
            {
                m_Editor.WriteMessage("Errore creazione stile profilo " + nome + "!" + Convert.ToChar(10));
            }
            return true;

        } // fine Sub

        /// <summary>
        /// Permette di creare uno stile banda
        /// </summary>
        public bool CreateBandStyleSet(string nome)
        {
            // Creates the band set nome and a profile data band style, configures that band style,
            // and adds it as a bottom item of the set. It returns false when either already
            // exists, and true after success or a caught error.
            try
            {
                // Same transaction as the caller, who keeps it.
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    ////////////////////////////////////////////////////////////////////////////////
                    //////////////////////////// creo un band style set ////////////////////////////
                    ////////////////////////////////////////////////////////////////////////////////
                    ProfileViewBandSetStyle finca = null;
                    ObjectId sbsId = ObjectId.Null;
                    ProfileViewBandSetStyleCollection collection = m_CivilDoc.Styles.ProfileViewBandSetStyles;

                    //verifico se esiste lo stile
                    try
                    {
                        sbsId = collection[nome];
                    }
                    catch (SystemException)
                    {
                    }
                    if (sbsId != ObjectId.Null)
                    {
                        // An existing band set is left as is, without checking its items.
                        return false;
                    }
                    sbsId = m_CivilDoc.Styles.ProfileViewBandSetStyles.Add(nome);
                    finca = trans.GetObject(sbsId, OpenMode.ForWrite) as ProfileViewBandSetStyle;

                    ////////////////////////////////////////////////////////////////////////////////
                    ////////////////////////// creo un band data style /////////////////////////////
                    ////////////////////////////////////////////////////////////////////////////////
                    ProfileDataBandStyle profileDataBandStyle = null;
                    sbsId = ObjectId.Null;

                    ObjectId labelStyleId = ObjectId.Null;

                    //verifico se esiste lo stile
                    try
                    {
                        // The data band style has its own fixed name,
                        // PROFILEVIEW_PROFILE_BAND_STYLE_NAME, independent of nome.
                        sbsId = m_CivilDoc.Styles.BandStyles.ProfileViewProfileDataBandStyles[PROFILEVIEW_PROFILE_BAND_STYLE_NAME];
                    }
                    catch (SystemException)
                    {
                    }
                    if (sbsId != ObjectId.Null)
                    {
                        // If the data band style already exists, the method returns false after
                        // the band set above has been added, so that set gets no bottom item from
                        // this call.
                        return false;
                    }

                    sbsId = m_CivilDoc.Styles.BandStyles.ProfileViewProfileDataBandStyles.Add(PROFILEVIEW_PROFILE_BAND_STYLE_NAME);
                    profileDataBandStyle = trans.GetObject(sbsId, OpenMode.ForWrite) as ProfileDataBandStyle;

                    //Attivo linea terreno
                    ProfileDataDisplayStyle pdds = profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.GroundLine);
                    pdds.Visible = true;
                    // ACI colour 10 is shared by the curve line and the vertical geometry line.
                    Color colVert = Color.FromColorIndex(ColorMethod.ByAci, 10);
                    //modifico il colore della linea curva verticale
                    pdds = profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.CurveLine);
                    pdds.Color = colVert;
                    pdds.Visible = true;
                    //modifico colore e stile di linea quote progetto
                    labelStyleId = profileDataBandStyle.HGPLabelStyleId;
                    LabelStyle ls = trans.GetObject(labelStyleId, OpenMode.ForWrite) as LabelStyle;
                    ObjectIdCollection comps = ls.GetComponents(LabelStyleComponentType.Text);
                    // Takes the first text component of the label style, so the style must have at
                    // least one.
                    labelStyleId = comps[0];
                    LabelStyleTextComponent ltc = trans.GetObject(labelStyleId, OpenMode.ForWrite) as LabelStyleTextComponent;
                    ltc.Text.Color.Value = Color.FromColorIndex(ColorMethod.ByAci, 11);
                    //modifico il colore e il tipo di linea
                    pdds = profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.VerticalGeomLine);
                    pdds.Color = colVert;
                    pdds.Linetype = "ByBlock";
                    pdds.Visible = true;
                    //modifico il colore osservato
                    Color colLine = Color.FromColorIndex(ColorMethod.ByAci, 80);
                    pdds = profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.FGLine);
                    pdds.Color = colLine;
                    pdds.Visible = true;
                    //modifico intestazione
                    labelStyleId = profileDataBandStyle.TitleTextLabelStyleId;
                    ls = trans.GetObject(labelStyleId, OpenMode.ForWrite) as LabelStyle;
                    comps = ls.GetComponents(LabelStyleComponentType.Text);
                    labelStyleId = comps[0];
                    ltc = trans.GetObject(labelStyleId, OpenMode.ForWrite) as LabelStyleTextComponent;
                    // The band title is fixed text with a height of 0.0125.
                    ltc.Text.Contents.Value = "Profile Data 01";
                    ltc.Text.Height.Value = 0.0125;
                    //tolgo vari stili
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.CutLine).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.DisplayBorder).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.HGPGraphic).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.HGPGraphicFBV).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.HGPGraphicPointer).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.HGPGraphicPORP).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.HGPMask).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.VerticalGeomLine).Visible = false;
                    profileDataBandStyle.GetDisplayStylePlan(ProfileDataDisplayStyleType.WideningLine).Visible = false;

                    ////////////////////////////////////////////////////////////////////////////////
                    /////////////////// aggiungo ad uno stile banda i componenti ///////////////////
                    ////////////////////////////////////////////////////////////////////////////////
                    finca.GetBottomBandSetItems().Add(m_MdiActiveDoc.Database,
                                                        BandType.ProfileData, PROFILEVIEW_PROFILE_BAND_STYLE_NAME);
                    m_Editor.WriteMessage("Stile profilo finca creato!" + Convert.ToChar(10));

                }
            }
            catch (SystemException)
            {
                m_Editor.WriteMessage("Errore creazione stile profilo finca!" + Convert.ToChar(10));
            }
            return true;
        } // fine Sub

        //crea stile profilo
        public bool CreateProfileStyle()
        {
            // Returns false when PROFILE_STYLE_NAME already exists, leaving its colours unchanged.
            // It returns true after creating the style or after a caught error.
            try
            {
                // This uses the already open top transaction, which the caller commits.
                Transaction tr = m_TransactionManager.TopTransaction;
                {
                    ProfileStyleCollection ProfileStyles = m_CivilDoc.Styles.ProfileStyles;

                    ObjectId id = ObjectId.Null;
                    ProfileStyle profileStyle = null;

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
                        return false; //lo stile esiste già
                    }

                    id = ProfileStyles.Add(PROFILE_STYLE_NAME);
                    profileStyle = (ProfileStyle)tr.GetObject(id, OpenMode.ForWrite);
                    // The symmetrical parabola gets colour 140, a linetype scale of 200 and is
                    // made visible; the other components below only get a colour.
                    DisplayStyle dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.SymmetricalParabola);

                    Autodesk.AutoCAD.Colors.Color color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 140);
                    dStyle.Color = color;
                    dStyle.LinetypeScale = 200;
                    dStyle.Visible = true;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.ParabolicCurveExtensions);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 140);
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.LineExtensions);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 190);
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.Line);
                    // colRitorno and colAndataCorsia go through Convert.ToInt16, so a value that
                    // is not a valid short throws and ends in the catch with the style partly
                    // coloured.
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, Convert.ToInt16(colRitorno));
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.AsymmetricalParabola);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, Convert.ToInt16(colAndataCorsia));
                    dStyle.Color = color;
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.CircularCurveExtensions);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 130);
                    dStyle.Color = color;
                    //profilocurva
                    dStyle = profileStyle.GetDisplayStyleProfile(ProfileDisplayStyleProfileType.Curve);
                    color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 110);
                    dStyle.Color = color;
                    m_Editor.WriteMessage("Stile profilo creato!" + Convert.ToChar(10).ToString());
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore creazione stile profilo!" + Convert.ToChar(10).ToString());
            }

            return true;
        }

        public void cancellaVel(ObjectId ViewId, ObjectId ProfileId, Autodesk.AutoCAD.DatabaseServices.Transaction ts)
        {
            // Erases every PVI label group of ProfileId in ViewId within the caller's transaction.
            // Errors are swallowed without a message, so an exception part-way leaves some groups
            // erased and others not.
            try
            {
                ObjectIdCollection objectsToDelete = ProfilePVILabelGroup.GetAvailableLabelGroupIds(ViewId, ProfileId);
                foreach (ObjectId x in objectsToDelete)
                {
                    ProfilePVILabelGroup lb1 = ts.GetObject(x, OpenMode.ForWrite) as ProfilePVILabelGroup;
                    lb1.Erase();
                }
            }
            catch (System.SystemException)
            {
            }
        }

        public void cancellaPendenze(ObjectId ViewId, ObjectId ProfileId, Autodesk.AutoCAD.DatabaseServices.Transaction ts)
        {
            // Same pattern for the line (grade) label groups of the profile in the view, also with
            // errors swallowed silently.
            try
            {
                ObjectIdCollection objectsToDelete = ProfileLineLabelGroup.GetAvailableLabelGroupIds(ViewId, ProfileId);
                foreach (ObjectId x in objectsToDelete)
                {
                    ProfileLineLabelGroup lb1 = ts.GetObject(x, OpenMode.ForWrite) as ProfileLineLabelGroup;
                    lb1.Erase();
                }
            }
            catch (System.SystemException)
            {
            }
        }

        private List<string> getCodiciSezioni()
        {
            // Gathers the distinct corridor codes of the links found at the alignment's corridor
            // sections, in first-seen order. On an error it writes the message and returns the
            // codes gathered so far.
            List<string> listaCodici = new List<string>();
            try
            {
                CivilDocument m_Civil3DDoc = CivilApplication.ActiveDocument;
                //Studio la geometria dei collegamenti in corrispondenza di ogni sezione
                Transaction m_transaction = m_TransactionManager.TopTransaction;
                {
                    // Sections are reached through each sample line group's section sources, then
                    // each source's section ids.
                    ObjectIdCollection m_SampleLineIdList = m_Alignment.GetSampleLineGroupIds();
                    for (int j = 0; j < m_SampleLineIdList.Count; j++)
                    {
                        using (SampleLineGroup m_SampleLineGroup = (m_transaction.GetObject(m_SampleLineIdList[j], OpenMode.ForRead) as SampleLineGroup))
                        {
                            foreach (SectionSource source in m_SampleLineGroup.GetSectionSources())
                            {
                                ObjectIdCollection m_SectionIdList = source.GetSectionIds();
                                for (int k = 0; k < m_SectionIdList.Count; k++)
                                {
                                    // Null ids are skipped, since a source may have no section at
                                    // some sample lines.
                                    if (!m_SectionIdList[k].IsNull)
                                    {
                                        // Exact type comparison, so only objects whose runtime
                                        // type is CorridorSection itself are read.
                                        if (m_transaction.GetObject(m_SectionIdList[k], OpenMode.ForRead).GetType() == typeof(CorridorSection))
                                        {
                                            using (CorridorSection m_section = (m_transaction.GetObject(m_SectionIdList[k], OpenMode.ForRead) as CorridorSection))
                                            {
                                                ObjectId m_corrId = m_section.GetCorridor();
                                                Corridor m_referenceCorridor = m_transaction.GetObject(m_corrId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Corridor;
                                                // The assembly is taken from the corridor's first
                                                // baseline at the section's station; a corridor with
                                                // no baselines makes First throw, ending the whole
                                                // scan.
                                                AppliedAssembly m_assembly = m_referenceCorridor.Baselines.First().GetAppliedAssemblyAtStation(m_section.Station);
                                                foreach (CalculatedLink link in m_assembly.Links)
                                                {
                                                    foreach (string codice in link.CorridorCodes)
                                                    {
                                                        // Contains keeps the list free of duplicates; the
                                                        // check is linear, so cost grows with codes times
                                                        // links.
                                                        if (!listaCodici.Contains(codice))
                                                            listaCodici.Add(codice);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10).ToString());
            }
            return listaCodici;
        }

        List<datiSezione> getLinksSezioni(List<string> listaCodici)
        {
            // Builds one datiSezione for each pair of corridor section and code in listaCodici,
            // walking sample line groups, then their sample lines, then each line's section ids.
            // Example: 3 corridor sections and 4 codes give 12 records, grouped by section and
            // ordered by listaCodici inside each. On an error the records built so far are
            // returned.
            var returnValue = new List<datiSezione>();
            try
            {
                CivilDocument civilDoc = CivilApplication.ActiveDocument;
                var tr = m_TransactionManager.TopTransaction;
                {
                    var groupIds = m_Alignment.GetSampleLineGroupIds();
                    for (int i = 0; i < groupIds.Count; i++)
                    {
                        // The group, its sample lines, sections and corridors are all opened for
                        // write in the caller's top transaction.
                        using (SampleLineGroup group = tr.GetObject(groupIds[i], OpenMode.ForWrite) as SampleLineGroup)
                        {
                            var lineIds = group.GetSampleLineIds();
                            for (int j = 0; j < lineIds.Count; j++)
                            {
                                using (SampleLine line = tr.GetObject(lineIds[j], OpenMode.ForWrite) as SampleLine)
                                {
                                    var secIds = line.GetSectionIds();
                                    for (int k = 0; k < secIds.Count; k++)
                                    {
                                        if (!secIds[k].IsNull)
                                        {
                                            var entSez = tr.GetObject(secIds[k], OpenMode.ForWrite);
                                            Type tipSez = entSez.GetType();
                                            if (tipSez == typeof(CorridorSection))
                                            {
                                                using (var corSection = tr.GetObject(secIds[k], OpenMode.ForWrite) as CorridorSection)
                                                {
                                                    var corId = corSection.GetCorridor();
                                                    var corr = tr.GetObject(corId, OpenMode.ForWrite) as Corridor;
                                                    // The applied assembly is looked up at the section's
                                                    // station, while the record stores the sample line's
                                                    // station.
                                                    var loCorridor = corr.Baselines.First().GetAppliedAssemblyAtStation(corSection.Station);

                                                    foreach (var cod in listaCodici)
                                                    {
                                                        // A record is added for every code, even when the
                                                        // assembly has no link with that code; rec.links
                                                        // then holds whatever GetLinksByCode returns for it.
                                                        datiSezione rec;
                                                        rec = new datiSezione();
                                                        rec.stazione = line.Station;
                                                        rec.sezione = corSection;
                                                        rec.linea = line;
                                                        rec.codice = cod;
                                                        rec.links = loCorridor.GetLinksByCode(cod);
                                                        returnValue.Add(rec);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                // Only SystemException is caught here; the message is written and the partial list
                // is still returned.
                m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
            }
            return returnValue;
        }
    }
}
