/*
 * Draws lane widening lines along a Civil 3D alignment. leggeTracciato copies the sub-entities of
 * the alignment in m_Alignment into one ordered list, matches the shape around each arc against
 * three patterns, and hands each match to a creaAllargamento routine. creaAllargamento2 handles
 * two arcs joined by a middle spiral: it builds offset polylines and arcs for every lane boundary
 * on the inner side of the first arc and then on the outer side, and joins each boundary's pieces
 * into one line. Lines go on layers chosen through settaLayerCorr, which needs an open top
 * transaction on m_Database. listElements is a separate diagnostic that prints the same sub-entity
 * sequence for an alignment the user picks.
 */
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using System.Collections.Generic;

using Autodesk.AutoCAD.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;
using Autodesk.AutoCAD.Colors;
using System;
using Autodesk.AutoCAD.EditorInput;

namespace GarvaVex2024
{
	public partial class GarvaVex2024Class : Autodesk.AutoCAD.Runtime.IExtensionApplication
	{
		/// <summary>
		/// Prints one line per sub-entity of a picked alignment, numbered as entity.subentity, with
		/// its type and station range, to the command line.
		/// </summary>
		public void listElements()
		{
			CivilDocument CivDoc = CivilApplication.ActiveDocument;
			Editor Ed = Application.DocumentManager.MdiActiveDocument.Editor;

			// The alignment is read through this transaction, and it is committed once every
			// entity has been listed.
			using (Transaction transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
			{
				PromptEntityOptions peo = new PromptEntityOptions("\nSelect Alignment to Offset:");
				peo.SetRejectMessage("\nObject must be an Alignment:\n");
				peo.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), false);

				PromptEntityResult per = Ed.GetEntity(peo);


				// A cancelled prompt leaves the id null: nothing to list.
				ObjectId alignID = per.ObjectId;
				if (alignID.IsNull)
					return;


				Alignment a = transaction.GetObject(alignID, OpenMode.ForRead) as Alignment;

				// Entities form a chain that starts at FirstEntity and follows EntityAfter; -1
				// marks the end of the walk.
				int current = a.Entities.FirstEntity;
				int count = 0;
				while (current != -1)
				{
					AlignmentEntity nextEnt = a.Entities.EntityAtId(current);
					// count is the 1-based position in the chain and j is the 0-based index inside
					// the entity, so the second sub-entity of the third entity prints as "3.1".
					count++;
					for (var j = 0; j < nextEnt.SubEntityCount; j++)
					{
						AlignmentSubEntity sub = nextEnt[j];
						switch (sub.SubEntityType)
						{
							case AlignmentSubEntityType.Arc:
								// The casts in these cases only check the concrete sub-entity
								// class; their results are not read.
								Ed.WriteMessage("\n" + count + "." + j + ": Arc (" + sub.StartStation + "-" + sub.EndStation + ")");
								System.Console.WriteLine("AlignmentSubEntityType.Arc");
								var arc = (AlignmentSubEntityArc)sub;
								break;
							case AlignmentSubEntityType.Line:
								Ed.WriteMessage("\n" + count + "." + j + ": Line (" + sub.StartStation + "-" + sub.EndStation + ")");
								var line = (AlignmentSubEntityLine)sub;
								break;
							case AlignmentSubEntityType.Spiral:
								Ed.WriteMessage("\n" + count + "." + j + ": Spiral (" + sub.StartStation + "-" + sub.EndStation + ")");
								var spiral = (AlignmentSubEntitySpiral)sub;
								break;
							default:
								Ed.WriteMessage("\n" + count + "." + j + ": NoType");
								Console.WriteLine("Default case");
								break;
						}
					}
					// The walk ends after LastEntity instead of relying on EntityAfter, so the
					// last entity is listed exactly once.
					if (nextEnt.EntityId != a.Entities.LastEntity)
					{
						current = nextEnt.EntityAfter;
					}
					else
					{
						current = -1;
					}
				}
				transaction.Commit();
			}

		}

		/// <summary>
		/// Returns true if at least one widening routine reported drawing something; errors are
		/// reported on the editor and the result is false unless something was drawn before the
		/// error.
		/// </summary>
		public bool leggeTracciato()
		{
			bool out_disegnato = false;
			try
			{
				{
					// Flattens the alignment into a single ordered list so that patterns can look
					// across entity boundaries, for example a spiral that ends one entity and an
					// arc that starts the next.
					List<AlignmentSubEntity> entita = new List<AlignmentSubEntity>();
					AlignmentEntity cur = null;

					// The do-while always reads FirstEntity once, so an alignment whose first
					// entity is also its last yields that entity's sub-entities and stops.
					do
					{
						if (cur == null)
							cur = m_Alignment.Entities.EntityAtId(m_Alignment.Entities.FirstEntity);
						else
							cur = m_Alignment.Entities.EntityAtId(cur.EntityAfter);
						for (int i = 0; i < cur.SubEntityCount; i++)
						{
							entita.Add(cur[i]);
						}

					} while (cur.EntityId != m_Alignment.Entities.LastEntity);

					// The loop stops one short of the end so entita[a + 1] exists; each pattern
					// first checks that the neighbours it reads exist, so an arc near either end of
					// the alignment only matches the patterns that fit.
					for (int a = 0; a < entita.Count - 1; a++)
					{
						// Only arcs anchor a pattern; lines and spirals are read as neighbours of
						// an arc.
						if (entita[a].SubEntityType == AlignmentSubEntityType.Arc)
						{

							AlignmentSubEntityArc arco = (AlignmentSubEntityArc)entita[a];
							{
								// Logs once per arc examined, whether or not a pattern matches.
								scriveLog("ALLARGAMENTO", true);
								// Pattern 1, a single arc between spirals: line/spiral, spiral,
								// ARC, spiral, line/spiral. If entita[a + 2] is an arc, this test
								// fails and the compound test below gets its turn.
								if (a >= 2 && a + 2 < entita.Count && entita[a - 1].SubEntityType == AlignmentSubEntityType.Spiral && (entita[a - 2].SubEntityType == AlignmentSubEntityType.Line || entita[a - 2].SubEntityType == AlignmentSubEntityType.Spiral) && entita[a + 1].SubEntityType == AlignmentSubEntityType.Spiral && (entita[a + 2].SubEntityType == AlignmentSubEntityType.Line || entita[a + 2].SubEntityType == AlignmentSubEntityType.Spiral))
								{
									if (creaAllargamento(entita[a - 1], entita[a - 2], arco, entita[a + 1], entita[a + 2]))
										out_disegnato = true;
								}
								else
								{
									// Pattern 2, two arcs joined by one spiral: line/spiral,
									// spiral, ARC, spiral, ARC, spiral, line/spiral. When the
									// second arc at a + 2 is visited later, its a - 2 neighbour is
									// this arc, so none of the three patterns match it again and
									// the compound curve is drawn once.
									if (a >= 2 && a + 4 < entita.Count && entita[a - 1].SubEntityType == AlignmentSubEntityType.Spiral && (entita[a - 2].SubEntityType == AlignmentSubEntityType.Line || entita[a - 2].SubEntityType == AlignmentSubEntityType.Spiral) && entita[a + 1].SubEntityType == AlignmentSubEntityType.Spiral && entita[a + 2].SubEntityType == AlignmentSubEntityType.Arc && entita[a + 3].SubEntityType == AlignmentSubEntityType.Spiral && (entita[a + 4].SubEntityType == AlignmentSubEntityType.Line || entita[a + 4].SubEntityType == AlignmentSubEntityType.Spiral))
									{
										AlignmentSubEntityArc arco2 = (AlignmentSubEntityArc)entita[a + 2];
										if (creaAllargamento2(entita[a - 1], entita[a - 2], arco, entita[a + 1], arco2, entita[a + 3], entita[a + 4]))
											out_disegnato = true;
									}
									else
									{
										// Pattern 3, an arc placed directly between two lines with
										// no spirals.
										if (a >= 1 && entita[a - 1].SubEntityType == AlignmentSubEntityType.Line && entita[a + 1].SubEntityType == AlignmentSubEntityType.Line)
										{
											if (creaAllargamento3(entita[a - 1], arco, entita[a + 1]))
												out_disegnato = true;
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
				m_Editor.WriteMessage("Errore lettura tracciato (" + ex.Message + ")" + Convert.ToChar(10));
			}

			// Any match that drew something makes the result true, even if later matches fail.
			return out_disegnato;
		}
		/// <summary>
		/// Draws the widening for two arcs joined by a spiral. E2 and E1 precede the first arc, C
		/// joins the arcs, and U1 and U2 follow the second arc. It returns false at once if a
		/// computed widening falls below DIACURVA_MIN.
		/// </summary>
		public bool creaAllargamento2(AlignmentSubEntity alignSubE1, AlignmentSubEntity alignSubE2, AlignmentSubEntityArc curva, AlignmentSubEntity alignSubC, AlignmentSubEntityArc curva2, AlignmentSubEntity alignSubU1, AlignmentSubEntity alignSubU2)
		{
			bool out_disegnato = false;
			bool transizione_corta = false;
			var p1pol = new List<Point3d>();
			try
			{
				// Length used for the short lead-in and lead-out pieces. A first arc shorter than
				// 15 uses half its length instead, so a 10 long arc gives 5.
				var lunghezza_spirale = DIM_TRATTOINIZIO;
				if (curva.Length < 15)
					lunghezza_spirale = curva.Length / 2;
				// +1 for a clockwise first arc, -1 otherwise. The first loop offsets on this side
				// and the second loop on the opposite side.
				double curva_senso = 1;
				if (!curva.Clockwise)
					curva_senso = -1;

				// Spiral lengths extended by a lead piece at each end, passed with the plain
				// spiral lengths so the points can be placed along the transition.
				var spLenIn = alignSubE1.Length + lunghezza_spirale * 2;
				var spLenOut = alignSubU1.Length + lunghezza_spirale * 2;
				var exLenIn = alignSubE1.Length;
				var exLenOut = alignSubU1.Length;
				// One pass per lane boundary on the inner side of the first arc, from boundary 0
				// to NUM_CORSIE inclusive, so two lanes give three lines.
				for (int a = 0; a <= NUM_CORSIE; a++)
				{
					// The base widening is 45 divided by the radius, so a radius of 90 gives 0.5.
					double angoloAllargamento = 45 / (curva.Radius);
					// For a single lane with no separation on a tight arc, boundary 0 uses the
					// radius widened by one lane.
					if (curva.Radius < 40 && NUM_CORSIE == 1 && DIST_CARR == 0)
						if (a == 0)
							angoloAllargamento = 45 / (curva.Radius + LARG_CORSIA);
					// With several lanes or a separation, boundary 0 uses the radius plus half the
					// total width and the other boundaries use the radius minus half of it. For 2
					// lanes of 3.5 and radius 100 this gives 45/103.5 ≈ 0.435 and 45/96.5 ≈ 0.466.
					if ((NUM_CORSIE > 1 || DIST_CARR > 0))
						if (a == 0)
							angoloAllargamento = 45 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
						else
							angoloAllargamento = 45 / (curva.Radius - (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
					// RIDUZ_ALL is a percentage cut, so 20 keeps 80% of the widening.
					if (RIDUZ_ALL > 0)
						angoloAllargamento = angoloAllargamento / 100 * (100 - RIDUZ_ALL);
					// Leaving here skips the short-transition message at the end, and lines drawn
					// for earlier boundaries stay in the drawing.
					if (angoloAllargamento < DIACURVA_MIN) return false;

					// Without a separation the widening multiplier is a + NUM_CORSIE. With one
					// lane, boundary 0 gets 1× the widening and boundary 1 gets 2×.
					double centro = 0;
					if (DIST_CARR == 0)
						centro = NUM_CORSIE;
					// With a separation, boundary 0 is the separation edge. It is drawn as a plain
					// offset at DIST_CARR/2 from the lead-in before E2 ends to the lead-out after
					// U2 starts, with no widening.
					if (DIST_CARR > 0 && a == 0)
					{
						if (curva_senso == 1)
							settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
						else
							settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);

						List<Point3d> p1polE = calcolaPuntiEsterni(alignSubE2.EndStation - lunghezza_spirale, alignSubU2.StartStation + lunghezza_spirale, curva_senso, DIST_CARR / 2);
						Autodesk.AutoCAD.DatabaseServices.Polyline3d polEst = disegnaPolilinea3d(p1polE);
						out_disegnato = true;
					}
					else
					{
						// Layer by boundary: 0 is the inner edge, boundaries below NUM_CORSIE are
						// lane lines, and the last is the outer edge, with the side picked by the
						// curve direction.
						if (a == 0)
							settaLayerCorr(INT_EDGE_LAYER_NAME);
						else
						{
							if (a < NUM_CORSIE)
							{
								if (curva_senso == 1)
									settaLayerCorr(RIGHT_LANE_LAYER_NAME);
								else
									settaLayerCorr(LEFT_LANE_LAYER_NAME);
							}
							else
							{
								if (curva_senso == 1)
									settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
								else
									settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
							}
						}


						List<Point3d> p1polAlti = new List<Point3d>();
						Point3d endIn = new Point3d();
						Point3d startCurv = new Point3d();
						Point3d startOut = new Point3d();
						Autodesk.AutoCAD.DatabaseServices.Polyline3d pol_Int = new Autodesk.AutoCAD.DatabaseServices.Polyline3d();
						Autodesk.AutoCAD.DatabaseServices.Polyline3d pol_Out = new Autodesk.AutoCAD.DatabaseServices.Polyline3d();

						scriveLog("ENTRATA", true);
						//colago la poly ai miei punti
						p1pol = new List<Point3d>();

						//1.	Entrata con corsie parziali
						p1polAlti = calcolaPuntiAllargamento(alignSubE2.EndStation - lunghezza_spirale, lunghezza_spirale, 0, 1, curva_senso, angoloAllargamento * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, exLenIn, spLenIn);
						// Entry points are gathered in order: lead-in before E1, then along E1,
						// then the first lead piece of the first arc.
						p1pol.AddRange(p1polAlti);
						//2.	Entrata con corsie complete
						p1polAlti = calcolaPuntiAllargamento(alignSubE1.StartStation, exLenIn, lunghezza_spirale, 1, curva_senso, angoloAllargamento * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, exLenIn, spLenIn);
						p1pol.AddRange(p1polAlti);
						//3.	Curva con corsie complete
						p1polAlti = calcolaPuntiAllargamento(curva.StartStation, lunghezza_spirale, exLenIn + lunghezza_spirale, 1, curva_senso, angoloAllargamento * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, exLenIn, spLenIn);
						p1pol.AddRange(p1polAlti);
						// The entry polyline is drawn only for a spiral of at least 15; otherwise
						// it keeps a new object's handle, which is tested below.
						if (alignSubE1.Length >= 15)
							pol_Out = disegnaPolilinea3d(p1pol);

						// The arc piece starts at the last point of the entry run, so entry
						// polyline and arc meet.
						endIn = p1polAlti[p1polAlti.Count - 1];


						// The arc piece runs through offset points at the middle and at the end of
						// the first arc.
						startCurv = calcolaOffset(curva.EndStation, curva_senso, angoloAllargamento * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a);   /// OFFSET FROM CURVA EndStation ON AXIS CURV / NORMALE
						Point3d mid = calcolaOffset(curva.StartStation + (curva.Length / 2), curva_senso, angoloAllargamento * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a);
						Autodesk.AutoCAD.DatabaseServices.Arc arcSx = disegnaArco(endIn, mid, startCurv);

						//-------------------------------CALCOLO CURVA ESTERNA------------------------------------

						double angoloAllargamento2 = 45 / (curva2.Radius);
						// The second arc's widening follows the same radius and reduction rules as
						// the first, but it is not checked against DIACURVA_MIN.
						if (curva2.Radius < 40 && NUM_CORSIE == 1 && DIST_CARR == 0)
							if (a == 0)
								angoloAllargamento2 = 45 / (curva2.Radius + LARG_CORSIA);
						if ((NUM_CORSIE > 1 || DIST_CARR > 0))
							if (a == 0)
								angoloAllargamento2 = 45 / (curva2.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
							else
								angoloAllargamento2 = 45 / (curva2.Radius - (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
						if (RIDUZ_ALL > 0)
							angoloAllargamento2 = angoloAllargamento2 / 100 * (100 - RIDUZ_ALL);
						scriveLog("USCITA", true);
						p1pol = new List<Point3d>();

						//4.	Uscita con corsie complete
						p1polAlti = calcolaPuntiAllargamento(curva2.EndStation - lunghezza_spirale, lunghezza_spirale, exLenOut + lunghezza_spirale * 2, -1, curva_senso, angoloAllargamento2 * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, exLenOut, spLenOut);
						p1pol.AddRange(p1polAlti);
						// The first exit point closes the second arc piece below.
						startOut = p1polAlti[0];
						//5.	Uscita con corsie parziali
						p1polAlti = calcolaPuntiAllargamento(alignSubU1.StartStation, exLenOut, exLenOut + lunghezza_spirale, -1, curva_senso, angoloAllargamento2 * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, exLenOut, spLenOut);
						p1pol.AddRange(p1polAlti);
						p1polAlti = calcolaPuntiAllargamento(alignSubU2.StartStation, lunghezza_spirale, lunghezza_spirale, -1, curva_senso, angoloAllargamento2 * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, exLenOut, spLenOut);
						p1pol.AddRange(p1polAlti);
						// The exit polyline follows the same 15-length rule as the entry.
						if (alignSubU1.Length >= 15)
							pol_Int = disegnaPolilinea3d(p1pol);

						// The second arc piece goes from the offset at the second arc's start,
						// through its midpoint, to the first exit point.
						Point3d endIn2 = calcolaOffset(curva2.StartStation, curva_senso, angoloAllargamento2 * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a); /// OFFSET FROM CURVA2 StartSt ON AXIS CURV
						Point3d mid2 = calcolaOffset(curva2.StartStation + (curva2.Length / 2), curva_senso, angoloAllargamento2 * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a);
						Autodesk.AutoCAD.DatabaseServices.Arc arcDx = disegnaArco(endIn2, mid2, startOut);

						// The middle spiral piece runs from the end of the first arc piece to the
						// start of the second, with the widening blended between the two arcs'
						// values.
						scriveLog("CLOTOIDE", true);
						p1pol = new List<Point3d>();
						p1pol.Add(startCurv);
						p1polAlti = calcolaPuntiAllargamentoLineare(alignSubC.StartStation, alignSubC.Length, curva_senso, angoloAllargamento * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a, angoloAllargamento2 * (a + centro), DIST_CARR / 2 + LARG_CORSIA * a);
						p1pol.AddRange(p1polAlti);
						p1pol.Add(endIn2);
						// startCurv and endIn2 are added around the blended points so this
						// polyline touches both arc pieces.
						Autodesk.AutoCAD.DatabaseServices.Polyline3d pol_Cloto = disegnaPolilinea3d(p1pol);


						//----------------------------------------------------------------------------------------------

						if (pol_Out.Handle.ToString() != "0" && pol_Int.Handle.ToString() != "0")
							uniscePolilinee(pol_Out, arcSx, pol_Cloto, arcDx, pol_Int);
						else
						{
							// Handle "0" marks an entry or exit polyline that was never drawn, so
							// only the pieces that exist are joined. The 4-piece call starts from
							// the entry polyline and uniscePolilinee2 starts from the first arc
							// piece.
							if (pol_Out.Handle.ToString() != "0")
								uniscePolilinee(pol_Out, arcSx, pol_Cloto, arcDx);
							else
							{
								if (pol_Int.Handle.ToString() != "0")
									uniscePolilinee2(arcSx, pol_Cloto, arcDx, pol_Int);
								else
									uniscePolilinee2(arcSx, pol_Cloto, arcDx);
							}
						}
						// A missing entry or exit polyline means a transition under 15, which
						// triggers the message after all lines are drawn.
						if (pol_Out.Handle.ToString() == "0" || pol_Int.Handle.ToString() == "0") transizione_corta = true;
						out_disegnato = true;
					}
				}
				// Second pass for the outer side of the first arc, with side and widening negated.
				// Boundaries below NUM_CORSIE get widened lines and the last one gets a plain
				// outer edge.
				for (int i = 0; i <= NUM_CORSIE; i++)
				{
					// Each boundary has its own handler, so an AutoCAD runtime error on one line
					// is reported and the remaining boundaries are still drawn.
					try
					{
						var pEstes = new List<Point3d>();
						if (i < NUM_CORSIE)
						{
							// On this side the widening always uses the radius plus half the total
							// width, whatever the lane count.
							double angoloAllargamento = 45 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
							if (RIDUZ_ALL > 0)
								angoloAllargamento = angoloAllargamento / 100 * (100 - RIDUZ_ALL);
							if (angoloAllargamento < DIACURVA_MIN) return false;

							// Without a separation, boundary 0 is skipped on this side.
							if (i > 0 || DIST_CARR > 0)
							{
								if (i == 0)
								{
									if (curva_senso == +1)
										settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
									else
										settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
								}
								else
								{
									if (curva_senso == +1)
										settaLayerCorr(LEFT_LANE_LAYER_NAME);
									else
										settaLayerCorr(RIGHT_LANE_LAYER_NAME);
								}
								List<Point3d> p2polAlti = new List<Point3d>();
								Point3d endIn = new Point3d();
								Point3d startCurv = new Point3d();
								Point3d startOut = new Point3d();
								Autodesk.AutoCAD.DatabaseServices.Polyline3d pint = new Autodesk.AutoCAD.DatabaseServices.Polyline3d();
								Autodesk.AutoCAD.DatabaseServices.Polyline3d pest = new Autodesk.AutoCAD.DatabaseServices.Polyline3d();

								//colago la poly ai miei punti
								pEstes = new List<Point3d>();
								// The widening here is scaled by NUM_CORSIE - i, so it shrinks
								// toward the outer edge. With NUM_CORSIE 2, boundary 0 gets 2× and
								// boundary 1 gets 1×.
								p2polAlti = calcolaPuntiAllargamento(alignSubE2.EndStation - lunghezza_spirale, lunghezza_spirale, 0, 1, -curva_senso, -angoloAllargamento * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, exLenIn, spLenIn);
								pEstes.AddRange(p2polAlti);
								p2polAlti = calcolaPuntiAllargamento(alignSubE1.StartStation, exLenIn, lunghezza_spirale, 1, -curva_senso, -angoloAllargamento * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, exLenIn, spLenIn);
								pEstes.AddRange(p2polAlti);
								p2polAlti = calcolaPuntiAllargamento(curva.StartStation, lunghezza_spirale, exLenIn + lunghezza_spirale, 1, -curva_senso, -angoloAllargamento * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, exLenIn, spLenIn);
								pEstes.AddRange(p2polAlti);
								// Same 15-length rule as the first pass; pint stays undrawn for a
								// short entry spiral.
								if (alignSubE1.Length >= 15)
									pint = disegnaPolilinea3d(pEstes);
								// Last point of the first-arc lead piece, the start of the outer
								// arc piece.
								endIn = p2polAlti[p2polAlti.Count - 1];
								startCurv = calcolaOffset(curva.EndStation, -curva_senso, -angoloAllargamento * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
								Point3d mid = calcolaOffset(curva.StartStation + (curva.Length / 2), -curva_senso, -angoloAllargamento * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
								Autodesk.AutoCAD.DatabaseServices.Arc arcSx = disegnaArco(endIn, mid, startCurv);

								//-------------------------------CALCOLO CURVA ESTERNA------------------------------------

								double angoloAllargamento2 = 45 / (curva2.Radius);
								// The second arc's widening for the outer side; both branches of
								// the i == 0 test use the radius plus half the width.
								if (curva2.Radius < 40 && NUM_CORSIE == 1 && DIST_CARR == 0)
									if (i == 0)
										angoloAllargamento2 = 45 / (curva2.Radius + LARG_CORSIA);
								if ((NUM_CORSIE > 1 || DIST_CARR > 0))
									if (i == 0)
										angoloAllargamento2 = 45 / (curva2.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
									else
										angoloAllargamento2 = 45 / (curva2.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
								if (RIDUZ_ALL > 0)
									angoloAllargamento2 = angoloAllargamento2 / 100 * (100 - RIDUZ_ALL);
								pEstes = new List<Point3d>();

								// Outer exit run, built like the inner one but with side and
								// widening negated.
								p2polAlti = calcolaPuntiAllargamento(curva2.EndStation - lunghezza_spirale, lunghezza_spirale, exLenOut + lunghezza_spirale * 2, -1, -curva_senso, -angoloAllargamento2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, exLenOut, spLenOut);
								pEstes.AddRange(p2polAlti);
								// First exit point, used as the end of the second outer arc piece.
								startOut = p2polAlti[0];
								p2polAlti = calcolaPuntiAllargamento(alignSubU1.StartStation, exLenOut, exLenOut + lunghezza_spirale, -1, -curva_senso, -angoloAllargamento2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, exLenOut, spLenOut);
								pEstes.AddRange(p2polAlti);
								p2polAlti = calcolaPuntiAllargamento(alignSubU2.StartStation, lunghezza_spirale, lunghezza_spirale, -1, -curva_senso, -angoloAllargamento2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, exLenOut, spLenOut);
								pEstes.AddRange(p2polAlti);
								// The outer exit polyline is drawn only for an exit spiral of at
								// least 15.
								if (alignSubU1.Length >= 15)
									pest = disegnaPolilinea3d(pEstes);
								// Start and middle offsets of the second arc, for the outer arc
								// piece ending at startOut.
								Point3d endIn2 = calcolaOffset(curva2.StartStation, -curva_senso, -angoloAllargamento2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
								Point3d mid2 = calcolaOffset(curva2.StartStation + (curva2.Length / 2), -curva_senso, -angoloAllargamento2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
								Autodesk.AutoCAD.DatabaseServices.Arc arcDx = disegnaArco(endIn2, mid2, startOut);

								pEstes = new List<Point3d>();

								pEstes.Add(startCurv);
								// The middle spiral piece on the outer side, blended from the
								// first arc's widening to the second's.
								p2polAlti = calcolaPuntiAllargamentoLineare(alignSubC.StartStation, alignSubC.Length, -curva_senso, -angoloAllargamento * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, -angoloAllargamento2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
								pEstes.AddRange(p2polAlti);
								pEstes.Add(endIn2);
								// Bounded by startCurv and endIn2 so it meets both outer arc
								// pieces.
								Autodesk.AutoCAD.DatabaseServices.Polyline3d pol_Cloto = disegnaPolilinea3d(pEstes);

								//----------------------------------------------------------------------------------------------

								if (pint.Handle.ToString() != "0" && pest.Handle.ToString() != "0")
								{

									// Same joining rule as the inner side, using whichever of pint
									// and pest were drawn.
									uniscePolilinee(pint, arcSx, pol_Cloto, arcDx, pest);
								}
								else
								{
									if (pint.Handle.ToString() != "0")
										uniscePolilinee(pint, arcSx, pol_Cloto, arcDx);
									else
									{
										if (pest.Handle.ToString() != "0")
											uniscePolilinee2(arcSx, pol_Cloto, arcDx, pest);
										else
											uniscePolilinee2(arcSx, pol_Cloto, arcDx);
									}
								}
								// Short transitions on this side also trigger the final message.
								if (pint.Handle.ToString() == "0" || pest.Handle.ToString() == "0") transizione_corta = true;
								out_disegnato = true;
							}
						}
						else
						{
							// The last boundary on the outer side is the outer edge, drawn as a
							// plain offset over the whole stretch with no widening.
							if (curva_senso == 1)
								settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
							else
								settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
							// Offset is the full lane width plus half the separation, from the
							// lead-in before E2 ends to the lead-out after U2 starts.
							pEstes = calcolaPuntiEsterni(alignSubE2.EndStation - lunghezza_spirale, alignSubU2.StartStation + lunghezza_spirale, -curva_senso, LARG_CORSIA * i + DIST_CARR / 2);
							Autodesk.AutoCAD.DatabaseServices.Polyline3d polEst = disegnaPolilinea3d(pEstes);
							out_disegnato = true;
						}
					}
					catch (Autodesk.AutoCAD.Runtime.Exception ex)
					{
						m_Editor.WriteMessage("Errore creazione polilinea esterna (" + ex.Message + ")" + Convert.ToChar(10));
					}
				}
			}

			catch (System.SystemException ex)
			{
				m_Editor.WriteMessage("Errore disegno allargamento (" + ex.Message + ")" + Convert.ToChar(10));
			}
			// The message is shown once per call, after all boundaries on both sides.
			if (transizione_corta)
				System.Windows.Forms.MessageBox.Show("Lunghezza transizione non sufficiente per disegno completo allargamento");
			return out_disegnato;
		}

		/// <summary>
		/// Returns points every 0.1 station from inizio to inizio + lunghezza, offset to the side
		/// given by the sign of offset. The widening blends from allargamento toward allargamento2
		/// along the way, and each point is placed at the current widening plus largCorsia.
		/// </summary>
		public List<Point3d> calcolaPuntiAllargamentoLineare(double inizio, double lunghezza, double offset, double allargamento, double largCorsia, double allargamento2, double largCorsia2)
		{
			List<Point3d> ptList_out = new List<Point3d>();
			double intervalloPunti = 0.1;
			try
			{
				double x = 0, y = 0;

				// Number of 0.1 steps over the length; a length of 20 gives 200.
				double delta = (lunghezza / intervalloPunti);
				// Change in widening per step. From 1.0 to 0.6 over 200 steps this is 0.002, so at
				// step 100 the widening is 0.8.
				double deltaA = (allargamento - allargamento2) / delta;
				double delOff = 0;

				// Stations are accumulated by repeated addition of 0.1 and the end station is
				// included when reached.
				for (double posil = inizio; posil <= (inizio + lunghezza); posil += intervalloPunti)
				{
					// Sampling stops at the alignment's end with a message, so the list can be
					// shorter than the requested length.
					if (posil > m_Alignment.EndingStation)
					{
						m_Editor.WriteMessage("Lunghezza tracciato non sufficiente per calcolo allargamento" + Convert.ToChar(10));
						break;
					}
					// PointLocation gives plan coordinates at the station and signed offset, and
					// each point is placed with Z 0.
					m_Alignment.PointLocation(posil, (allargamento - delOff + largCorsia) * offset, ref x, ref y);
					Point3d pto1 = new Point3d(x, y, 0);
					ptList_out.Add(pto1);
					delOff += deltaA;
				}
			}
			catch (System.SystemException ex)
			{
				m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + Convert.ToChar(10));
			}
			return ptList_out;
		}


		/// <summary>
		/// Makes nomeLayer the current layer of m_Database, creating it in ACI color 3 if it is
		/// missing. It works in the top transaction, so it must be called while a transaction is
		/// open.
		/// </summary>
		public static void settaLayerCorr(string nomeLayer)
		{
			Transaction tr = m_TransactionManager.TopTransaction;
			{
				LayerTable lt = tr.GetObject(m_Database.LayerTableId, OpenMode.ForRead) as LayerTable;
				// The layer table is opened for read and upgraded to write only when a layer has
				// to be added.
				if (!lt.Has(nomeLayer))
				{
					using (LayerTableRecord ltr = new LayerTableRecord())
					{
						ltr.Color = Color.FromColorIndex(ColorMethod.ByAci, 3);
						ltr.Name = nomeLayer;
						lt.UpgradeOpen();
						lt.Add(ltr);
						// The new record must be added to the transaction after it joins the table
						// so the transaction commits it.
						tr.AddNewlyCreatedDBObject(ltr, true);
					}
				}
				// Called after the lookup or creation, so the name is present in the table here.
				m_Database.Clayer = lt[nomeLayer];
			}
		}


	}

}
