/*
 * Builds an AutoCAD table that lists, for each corridor section along a chosen Civil 3D alignment
 * and each section code the user ticks, the total width covered by that code's links. It also
 * holds geometry helpers, XML readers for speed and distance settings, and crest-curve sampling on
 * the vertical profile. The command method sets m_Alignment, asks for codes, calls getLinksSezioni
 * to gather links per sample-line section and then creaTabella to place the table. Both helpers
 * take m_TransactionManager.TopTransaction, so they must run while the command's transaction is
 * open, and that transaction is committed only when the table is created. The profile helpers read
 * m_VProfile and PASSOCALCOLO, and the design-speed lookup reads m_Alignment.
 */
using System;
using GarvaVex;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Point3d = Autodesk.AutoCAD.Geometry.Point3d;

namespace GarvaVex2024
{

	public partial class GarvaVex2024Class : IExtensionApplication
	{
		/// <summary>
		/// Tests whether pTest lies on the line through p1 and p2 with a tolerance of 0.001. A
		/// match with either endpoint in X and Y returns at once, checking Z only when pVer3D is
		/// set. Otherwise collinearity is checked in plan, and then, when pVer3D is set, the
		/// elevation is checked along the slope. Any exception yields false.
		/// </summary>
		public bool isAppartieneSegmento(Point3d pTest, Point3d p1, Point3d p2, bool pVer3D)
		{
			bool isAppartienesegmento = false;
			try
			{
				if (Math.Abs(pTest.X - p1.X) <= 0.001 & Math.Abs(pTest.Y - p1.Y) <= 0.001)
				{
					if (pVer3D)
					{
						isAppartienesegmento = Math.Abs(pTest.Z - p1.Z) <= 0.001;
					}
					else
					{
						isAppartienesegmento = true;
					}
					return isAppartienesegmento;
				}
				if (Math.Abs(pTest.X - p2.X) <= 0.001 & Math.Abs(pTest.Y - p2.Y) <= 0.001)
				{
					if (pVer3D)
					{
						isAppartienesegmento = Math.Abs(pTest.Z - p2.Z) <= 0.001;
					}
					else
					{
						isAppartienesegmento = true;
					}
					return isAppartienesegmento;
				}
				// A vertical line in plan (same X) or a horizontal one (same Y) would make the
				// ratio below divide by zero, so only the other coordinate is compared.
				if (Math.Abs(p2.X - p1.X) < 0.001)
				{
					isAppartienesegmento = Math.Abs(pTest.X - p1.X) <= 0.001;
				}
				else if (Math.Abs(p2.Y - p1.Y) < 0.001)
				{
					isAppartienesegmento = Math.Abs(pTest.Y - p1.Y) <= 0.001;
				}
				else
				{
					// Compares the fraction of the run along Y with the fraction along X. With
					// p1=(0,0), p2=(10,5) and pTest=(4,2), 2/5-4/10=0 gives true; pTest=(4,3)
					// gives 0.6-0.4=0.2, so false.
					double m = Math.Abs((pTest.Y - p1.Y) / (p2.Y - p1.Y) - (pTest.X - p1.X) / (p2.X - p1.X));
					isAppartienesegmento = Math.Abs(m) < 0.001;
				}
				// For a flat segment Z must match. A Z outside the segment's range, with a 0.0005
				// margin, fails. Otherwise the rise from the lower endpoint, as a fraction of the
				// total rise, must equal the plan distance from that endpoint as a fraction of the
				// plan length.
				if (isAppartienesegmento & pVer3D)
				{
					if (Math.Abs(p1.Z - p2.Z) <= 0.001)
					{
						isAppartienesegmento = Math.Abs(pTest.Z - p1.Z) <= 0.001;
					}
					else if (pTest.Z <= Math.Min(p2.Z, p1.Z) - Math.Abs(0.0005) | pTest.Z >= Math.Max(p2.Z, p1.Z) + Math.Abs(0.0005))
					{
						isAppartienesegmento = false;
					}
					else
					{
						// Example: p1=(0,0,100), p2=(10,0,110), pTest=(5,0,105) gives
						// ddist/delev=5/10 and dac/dab=5/10, so diff is 0 and the point belongs.
						double dab = GetDist2Point(p1, p2, false);
						double dac = GetDist2Point(pTest, p1.Z < p2.Z ? p1 : p2, false);
						double ddist = pTest.Z - Math.Min(p1.Z, p2.Z);
						double delev = Math.Max(p1.Z, p2.Z) - Math.Min(p1.Z, p2.Z);
						double diff = Math.Abs(ddist / delev - dac / dab);
						isAppartienesegmento = diff < 0.001;
					}
				}
			}
			catch (System.Exception ex)
			{
				isAppartienesegmento = false;
			}
			return isAppartienesegmento;
		}
		/// <summary>
		/// Euclidean distance, in plan only or in 3D when pVer3D is set; -1 is only the starting
		/// value before the formula runs.
		/// </summary>
		public double GetDist2Point(Point3d p1, Point3d p2, bool pVer3D)
		{
			double dist = -1.0d;
			try
			{
				if (pVer3D)
				{
					dist = Math.Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y) + (p2.Z - p1.Z) * (p2.Z - p1.Z));
				}
				else
				{
					dist = Math.Sqrt((p2.X - p1.X) * (p2.X - p1.X) + (p2.Y - p1.Y) * (p2.Y - p1.Y));
				}
			}
			catch (SystemException ex)
			{
			}
			return dist;
		}
		/// <summary>
		/// Reads the road-class XML and returns the VpMax of the first classe element whose
		/// descrizione attribute equals roadClass. Returns 0 when no class matches, the class has
		/// no VpMax, or reading fails.
		/// </summary>
		public double leggeVpMax(string roadClass)
		{
			double returnValue = 0.0d;
			try
			{
				using (XmlTextReader configFile = new XmlTextReader(nomefile_classi_stradali))
				{
					// With a null resolver the reader does not fetch external resources that the
					// file refers to.
					configFile.XmlResolver = null;
					bool found = false;
					while (configFile.ReadToFollowing("classe") && !found)
					{
						if (configFile.GetAttribute("descrizione") == roadClass)
						{
							bool lineFound = false;
							while (configFile.Read() && !lineFound)
							{
								if (configFile.NodeType == XmlNodeType.Element)
								{
									switch (configFile.Name)
									{
										case "VpMax":
											returnValue = configFile.ReadElementContentAsDouble();
											lineFound = true;
											break;
										// Reaching the next classe element means the matched class
										// had no VpMax, so the scan stops and returnValue stays 0.
										case "classe":
											lineFound = true;
											break;
									}
								}
							}

							found = true;
						}
					}
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + Convert.ToChar(10));
				returnValue = 0.0d;
			}
			return returnValue;
		}
		/// <summary>
		/// Picks the design speed of the first DesignSpeeds entry at or after stazione, falling
		/// back to the last entry. It then returns the distance of the last list entry whose speed
		/// does not exceed it. The list must be sorted by ascending vel, as leggeDistanzeRicomparsa
		/// returns it.
		/// </summary>
		public double leggeDistanzaRicomparsaStazione(double stazione, List<distRicomparsa> listaDistRicomparsa)
		{
			double returnValue = 0.0d;
			try
			{
				var vpmax = 0.0d;
				foreach (DesignSpeed design in m_Alignment.DesignSpeeds)
				{
					if (design.Station >= stazione)
					{
						vpmax = design.Value;
						break;
					}
				}
				// No entry at or after the station leaves vpmax at 0. An empty DesignSpeeds makes
				// Last() throw, which the catch turns into 0.
				if (vpmax == 0.0d)
				{
					vpmax = m_Alignment.DesignSpeeds.Last().Value;
				}

				// Example with (60,50), (80,70), (100,100): vpmax 90 stops at 100 and returns 70.
				// Vpmax 50 stops at the first entry and returns 50. Vpmax 120 never stops, so the
				// check below returns 100.
				for (int i = 0; i < listaDistRicomparsa.Count; i++)
				{
					if (listaDistRicomparsa[i].vel > vpmax)
					{
						if (i > 0)
						{
							returnValue = listaDistRicomparsa[i - 1].dist;
						}
						else
						{
							returnValue = listaDistRicomparsa[0].dist;
						}
						break;
					}
				}
				if (returnValue == 0.0d)
				{
					returnValue = listaDistRicomparsa.Last().dist;
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("Errore lettura distanza minima stazione!" + Convert.ToChar(10));
				returnValue = 0.0d;
			}
			return returnValue;
		}

		/// <summary>
		/// Builds one distRicomparsa per dato element from its VpMax and Distanza children, with 0
		/// for a missing child. The list is returned sorted by vel. On a read error the records
		/// read so far are still returned.
		/// </summary>
		public List<distRicomparsa> leggeDistanzeRicomparsa()
		{
			List<distRicomparsa> returnValue = new List<distRicomparsa>();
			try
			{
				using (var configFile = new XmlTextReader(nomefile_distanze_ricomparsa))
				{
					configFile.XmlResolver = null;
					double VpMax = 0.0d;
					double distRr = 0.0d;
					while (configFile.ReadToFollowing("dato"))
					{
						bool lineFound = false;
						while (configFile.Read() && !(configFile.NodeType == XmlNodeType.EndElement))
						{
							if (configFile.NodeType == XmlNodeType.Element)
							{
								switch (configFile.Name)
								{
									case "VpMax":
										VpMax = configFile.ReadElementContentAsDouble();
										break;
									case "Distanza":
										distRr = configFile.ReadElementContentAsDouble();
										break;
									case "dato":
										lineFound = true;
										break;
								}
							}
						}
						var dato = new distRicomparsa();
						dato.vel = VpMax;
						dato.dist = distRr;
						returnValue.Add(dato);
						// Resetting here keeps a dato that lacks a child from inheriting the
						// previous element's value.
						VpMax = 0.0d;
						distRr = 0.0d;
					}
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("Errore lettura file configurazione distanze ricomparsa!" + Convert.ToChar(10));
			}
			var sortedReturnValue = returnValue.OrderBy(x => x.vel).ToList();
			return sortedReturnValue;
		}
		/// <summary>
		/// Returns the Distanza of the first dato whose VpMax equals the argument within 0.001, or
		/// 0 when none matches or reading fails.
		/// </summary>
		public double leggeDistanzaRicomparsaOLD(double VpMax)
		{
			double returnValue = 0.0d;
			try
			{
				using (var configFile = new XmlTextReader(nomefile_distanze_ricomparsa))
				{
					configFile.XmlResolver = null;
					var found = false;
					var tmpVmax = 0.0d;
					var tmpDmin = 0.0d;
					while (configFile.ReadToFollowing("dato") && !found)
					{
						bool lineFound = false;
						while (configFile.Read() && !lineFound)
						{
							if (configFile.NodeType == XmlNodeType.Element)
							{
								switch (configFile.Name)
								{
									case "VpMax":
										tmpVmax = configFile.ReadElementContentAsDouble();
										break;
									case "Distanza":
										tmpDmin = configFile.ReadElementContentAsDouble();
										break;
									case "dato":
										lineFound = true;
										break;
								}
							}
						}
						if (Math.Abs(tmpVmax - VpMax) < 0.001)
						{
							returnValue = tmpDmin;
							found = true;
						}
					}
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("Errore lettura file configurazione distanze ricomparsa!" + Convert.ToChar(10));
				returnValue = 0.0d;
			}
			return returnValue;
		}
		/// <summary>
		/// For every crest curve of m_VProfile, samples stations from start to end every
		/// PASSOCALCOLO and keeps those with grade &gt;= 0, the rising side. Each record stores
		/// (station, elevation, 0) and the grade. PASSOCALCOLO must be positive or the loop never
		/// ends.
		/// </summary>
		List<tangente> getTangentiDossi()
		{
			List<tangente> returnValue = new List<tangente>();
			try
			{
				foreach (ProfileEntity ent in m_VProfile.Entities)
				{
					if (checkDosso(ent))
					{
						for (var station = ent.StartStation; station <= ent.EndStation; station += PASSOCALCOLO)
						{
							if (m_VProfile.GradeAt(station) >= 0.0d)
							{
								tangente rec;
								rec = new tangente();
								rec.pStazione = new Point3d(station, m_VProfile.ElevationAt(station), 0.0d);
								rec.coeff = m_VProfile.GradeAt(station);
								returnValue.Add(rec);
							}
						}
					}
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
			}
			return returnValue;
		}
		/// <summary>
		/// Mirror of getTangentiDossi: entities are taken last to first, stations go from end to
		/// start, and samples with grade &lt;= 0 are kept. This collects the falling side in
		/// reverse order.
		/// </summary>
		List<tangente> getTangentiDossiRitorno()
		{
			List<tangente> returnValue = new List<tangente>();
			try
			{
				// AsEnumerable makes Reverse bind to the LINQ method, which yields a reversed
				// sequence, rather than to List.Reverse, which returns nothing.
				foreach (ProfileEntity ent in m_VProfile.Entities.ToList().AsEnumerable().Reverse())
				{
					if (checkDosso(ent))
					{
						for (var station = ent.EndStation; station >= ent.StartStation; station -= PASSOCALCOLO)
						{
							if (m_VProfile.GradeAt(station) <= 0.0d)
							{
								tangente rec;
								rec = new tangente();
								rec.pStazione = new Point3d(station, m_VProfile.ElevationAt(station), 0.0d);
								rec.coeff = m_VProfile.GradeAt(station);
								returnValue.Add(rec);
							}
						}
					}
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
			}
			return returnValue;
		}
		/// <summary>
		/// True as soon as any profile entity is a crest curve. An exception while walking the
		/// entities gives false.
		/// </summary>
		bool checkDossi()
		{
			bool isDosso = false;
			try
			{
				foreach (ProfileEntity ent in m_VProfile.Entities)
				{
					if (checkDosso(ent))
					{
						isDosso = true;
						break;
					}
				}
			}
			catch
			{
			}
			return isDosso;
		}
		/// <summary>
		/// Checks CurveType for Crest on the three curve entity kinds. Every
		/// other entity type returns false.
		/// </summary>
		bool checkDosso(ProfileEntity pEnt)
		{
			bool retornVal = false;
			try
			{
				switch (pEnt.EntityType)
				{
					case ProfileEntityType.ParabolaAsymmetric:
						var ent6 = (ProfileParabolaAsymmetric)pEnt;
						if (ent6.CurveType == Autodesk.Civil.VerticalCurveType.Crest)
						{
							retornVal = true;
						}
						break;
					case ProfileEntityType.ParabolaSymmetric:
						var ent7 = (ProfileParabolaSymmetric)pEnt;
						if (ent7.CurveType == Autodesk.Civil.VerticalCurveType.Crest)
						{
							retornVal = true;
						}
						break;
					case ProfileEntityType.Circular:
						var ent8 = (ProfileCircular)pEnt;
						if (ent8.CurveType == Autodesk.Civil.VerticalCurveType.Crest)
						{
							retornVal = true;
						}
						break;
				}
			}
			catch
			{
			}
			return retornVal;
		}
		/// <summary>
		/// Command entry point: resolves the settings file paths next to the assembly, then selects
		/// the alignment and codes. It collects widths and inserts the table, and finally
		/// regenerates the view and shows any text gathered in errore.
		/// </summary>
		[CommandMethod("QuoteSezioni")]
		public void quoteSezioni()
		{
			initGlobal();
			nomefile_classi_stradali = AssemblyDirectory + @"\classi_stradali.xml";
			nomefile_stili = AssemblyDirectory + @"\stili.xml";
			errore = "";

			if (leggeStili())
			{
				try
				{
					CivilDocument civilDoc = CivilApplication.ActiveDocument;
					bool continua = false;
					// Every object opened below, including in getLinksSezioni and creaTabella,
					// belongs to this transaction. If it is disposed without Commit, those changes
					// are rolled back.
					using (Transaction tr = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
					{
						ObjectIdCollection selectedAlignments = civilDoc.GetAlignmentIds();
						// With no alignment the command stops. With exactly one it is used without
						// asking. With several the user picks one, and only Alignment entities are
						// accepted.
						if (selectedAlignments.Count == 0)
						{
							m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));
							System.Windows.Forms.MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Quote Sezioni", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
						}
						else if (selectedAlignments.Count == 1)
						{
							m_Alignment = tr.GetObject(selectedAlignments[0], OpenMode.ForWrite) as Alignment;
							continua = true;
						}
						else
						{
							PromptEntityOptions pneo = new PromptEntityOptions("\nSelezionare tracciato:");
							pneo.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
							pneo.AddAllowedClass(typeof(Alignment), false);
							PromptEntityResult per = m_Editor.GetEntity(pneo);
							// A cancelled pick returns a null ObjectId, so continua stays false
							// and nothing more happens.
							if (!per.ObjectId.IsNull)
							{
								ObjectId oEntityId = per.ObjectId;
								m_Alignment = tr.GetObject(oEntityId, OpenMode.ForWrite) as Alignment;
								continua = true;
							}
						}
						if (continua)
						{
							// Each code found gets a dialog row with Calcola set to false. The
							// (bool) cast below relies on every row holding a bool there.
							List<string> codes = getCodiciSezioni();
							CodesSelectionDialog dlg = new CodesSelectionDialog();
							foreach (string code in codes)
							{
								dlg.lstCodici.Rows.Add();
								dlg.lstCodici.Rows[dlg.lstCodici.Rows.Count - 1].Cells["Codice"].Value = code;
								dlg.lstCodici.Rows[dlg.lstCodici.Rows.Count - 1].Cells["Calcola"].Value = false;
							}
							var dlgRes = dlg.Display();
							if (dlgRes == CodesSelectionDialog.status.OK)
							{
								List<string> dlgCodes = new List<string>();
								foreach (System.Windows.Forms.DataGridViewRow row in dlg.lstCodici.Rows)
								{
									if ((bool)row.Cells["Calcola"].Value)
									{
										dlgCodes.Add(row.Cells["Codice"].Value.ToString());
									}
								}
								// Sorting by station and then code keeps the rows of one station
								// adjacent, which creaTabella needs to merge the station column.
								var sezSort = getLinksSezioni(dlgCodes);
								var sezAll = sezSort.OrderBy(x => x.stazione).ThenBy(y => y.codice).ToList();

								// Row 0 holds the headers; creaTabella styles its first data row
								// as header and the rest as data.
								List<List<string>> TableData = new List<List<string>>();
								List<string> titleValues = new List<string>();
								titleValues.Add("Progr.");
								titleValues.Add("Codice");
								titleValues.Add("Lunghezza (m)");
								TableData.Add(titleValues);

								foreach (datiSezione sez in sezAll)
								{
									try
									{
										titleValues = new List<string>();
										// The label is the literal "0+" followed by the station
										// with at most two decimals, e.g. 125.5 gives "0+125.5".
										titleValues.Add("0+" + sez.stazione.ToString("0.##"));
										titleValues.Add(sez.codice);
										// -999 marks a bound not yet set. A side that gets no
										// points keeps both its bounds at -999 and adds 0 to the
										// width.
										var minSx = -999.0d;
										var maxSx = -999.0d;
										var minDx = -999.0d;
										var maxDx = -999.0d;
										foreach (CalculatedLink link in sez.links)
										{
											using (Subassembly subAss = tr.GetObject(link.SubassemblyBelongedTo.SubassemblyId, OpenMode.ForWrite) as Subassembly)
											{
												foreach (CalculatedPoint pnt in link.CalculatedPoints)
												{
													try
													{
														// Offsets left of the baseline feed the Sx bounds
														// and all other sides feed the Dx bounds.
														if (subAss.Side == SubassemblySideType.Left)
														{
															if (pnt.StationOffsetElevationToBaseline.Y < minSx || minSx == -999.0d)
															{
																minSx = pnt.StationOffsetElevationToBaseline.Y;
															}
															if (pnt.StationOffsetElevationToBaseline.Y > maxSx || maxSx == -999.0d)
															{
																maxSx = pnt.StationOffsetElevationToBaseline.Y;
															}
														}
														else
														{
															if (pnt.StationOffsetElevationToBaseline.Y < minDx || minDx == -999.0d)
															{
																minDx = pnt.StationOffsetElevationToBaseline.Y;
															}
															if (pnt.StationOffsetElevationToBaseline.Y > maxDx || maxDx == -999.0d)
															{
																maxDx = pnt.StationOffsetElevationToBaseline.Y;
															}
														}
													}
													catch
													{
														// When reading the side throws, the point's offset
														// widens minSx and maxDx, and offset 0 is folded
														// into maxSx and minDx.
														if (pnt.StationOffsetElevationToBaseline.Y < minSx || minSx == -999.0d)
														{
															minSx = pnt.StationOffsetElevationToBaseline.Y;
														}
														if (0 > maxSx || maxSx == -999.0d)
														{
															maxSx = 0;
														}
														if (0 < minDx || minDx == -999.0d)
														{
															minDx = 0;
														}
														if (pnt.StationOffsetElevationToBaseline.Y > maxDx || maxDx == -999.0d)
														{
															maxDx = pnt.StationOffsetElevationToBaseline.Y;
														}
													}
												}
											}
										}
										// Width is the offset span on the left plus the span on
										// the right. E.g. left -7.5 to -3.5 and right 3.5 to 7.5
										// give 4+4=8.
										titleValues.Add((maxSx - minSx + (maxDx - minDx)).ToString("0.##"));
										TableData.Add(titleValues);
									}
									catch (SystemException ex)
									{
										m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
									}
								}
								// The table gets a merged station column, one right-aligned
								// column, and breaking. Commit happens only when the table was
								// appended; a cancelled point pick leaves the transaction
								// uncommitted.
								if (creaTabella("Lunghezze Codici Sezioni Tracciato: " + m_Alignment.Name, TableData, true, 1, true))
								{
									tr.Commit();
								}
							}
						}
					}
				}
				catch (SystemException ex)
				{
					m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
				}
			}
			m_Editor.Regen();
			if (errore != "")
			{
				System.Windows.Forms.MessageBox.Show(errore, "Quote Sezioni", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
			}
		}
		/// <summary>
		/// Creates a table one row taller than datiTabella, with a merged title row on top, and
		/// appends it to model space in the caller's top transaction. Returns false when the point
		/// prompt is not OK or anything throws, including an empty datiTabella.
		/// </summary>
		private bool creaTabella(string titolo, List<List<string>> datiTabella, bool unisciPrimaCol, int colDx, bool divideTab)
		{
			bool returnValue = false;
			try
			{
				Document ACADDoc = Application.DocumentManager.MdiActiveDocument;
				Database db = ACADDoc.Database;
				Editor ed = ACADDoc.Editor;
				int nRows = datiTabella.Count();
				int nCols = datiTabella[0].Count();
				PromptPointResult resPoint = ed.GetPoint("\nSeleziona punto di inserimento della tabella: ");
				if (resPoint.Status == PromptStatus.OK)
				{
					var tr = m_TransactionManager.TopTransaction;
					{
						var dict = (DBDictionary)tr.GetObject(db.TableStyleDictionaryId, OpenMode.ForRead);
						// A missing style name is replaced by "Standard" in the field itself, so
						// later calls also use "Standard".
						if (!dict.Contains(TABLE_TRACKLOSS_STYLE_NAME))
						{
							TABLE_TRACKLOSS_STYLE_NAME = "Standard";
						}
						Table tb = new Table();
						tb.TableStyle = dict.GetAt(TABLE_TRACKLOSS_STYLE_NAME);
						tb.SetSize(nRows + 1, nCols);
						tb.SetRowHeight(3);
						for (int i = 0; i < nCols; i++)
						{
							tb.Columns[i].Width = 70;
						}
						tb.Position = resPoint.Value;
						CellRange range = CellRange.Create(tb, 0, 0, 0, nCols - 1);
						tb.MergeCells(range);
						tb.Cells[0, 0].TextString = titolo;
						tb.Cells[0, 0].Style = "_TITLE";
						tb.Cells[0, 0].Alignment = CellAlignment.MiddleCenter;
						// Data row i goes to table row i+1 because row 0 is the title. Columns
						// from index nCols-colDx onward are right-aligned, so with 3 columns and
						// colDx 1 only the length column is.
						for (int i = 0; i < nRows; i++)
						{
							for (int j = 0; j < nCols; j++)
							{
								tb.Cells[i + 1, j].TextString = datiTabella[i][j];
								if (i == 0)
								{
									tb.Cells[i + 1, j].Style = "_HEADER";
								}
								else
								{
									tb.Cells[i + 1, j].Style = "_DATA";
								}
								if (j < nCols - colDx)
								{
									tb.Cells[i + 1, j].Alignment = CellAlignment.MiddleLeft;
								}
								else
								{
									tb.Cells[i + 1, j].Alignment = CellAlignment.MiddleRight;
								}
							}
						}

						if (unisciPrimaCol)
						{
							//merge prima colonna per valori uguali
							string prev = "";
							var first = -1;
							// Starts at row 2, the first row after title and header. Runs of equal
							// text in column 0 are merged. E.g. rows 2 and 3 with "0+20" and row 4
							// with "0+40" merge rows 2–3 when row 4 is reached, and the tail merge
							// after the loop closes the run at row 4.
							for (int i = 2; i < tb.Rows.Count; i++)
							{
								if (tb.Cells[i, 0].TextString != prev)
								{
									if (first != -1)
									{
										range = CellRange.Create(tb, first, 0, i - 1, 0);
										tb.MergeCells(range);
										tb.Cells[first, 0].Alignment = CellAlignment.MiddleCenter;
									}
									first = i;
									prev = tb.Cells[i, 0].TextString;
								}
							}
							if (first != -1)
							{
								range = CellRange.Create(tb, first, 0, tb.Rows.Count - 1, 0);
								tb.MergeCells(range);
								tb.Cells[first, 0].Alignment = CellAlignment.MiddleCenter;
							}
						}

						// The break settings split the table into parts placed to the right, 5
						// units apart. Each part is at most half the computed height and repeats
						// the top labels; they apply only when divideTab is true.
						tb.RecomputeTableBlock(true);
						tb.BreakFlowDirection = TableBreakFlowDirection.Right;
						tb.BreakOptions = TableBreakOptions.RepeatTopLabels;
						tb.SetBreakSpacing(5);
						tb.SetBreakHeight(0, tb.Height / 2);
						tb.RecomputeTableBlock(true);
						tb.GenerateLayout();
						tb.BreakEnabled = divideTab;
						BlockTable bt = (BlockTable)tr.GetObject(ACADDoc.Database.BlockTableId, OpenMode.ForRead);
						BlockTableRecord btr = (BlockTableRecord)tr.GetObject(bt[BlockTableRecord.ModelSpace],
													   OpenMode.ForWrite);

						// The new table must be both appended and registered with the transaction;
						// it persists only when the caller commits.
						btr.AppendEntity(tb);
						tr.AddNewlyCreatedDBObject(tb, true);

						returnValue = true;
					}
				}
			}
			catch (SystemException ex)
			{
				m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
			}
			return returnValue;
		}
		/// <summary>
		/// Walks every sample line group of m_Alignment, each sample line and each section id,
		/// keeping only CorridorSection objects. For each one it adds a record per requested code,
		/// holding the links with that code from the assembly applied at the section's station.
		/// </summary>
		List<datiSezione> getLinksSezioni(List<string> listaCodici)
		{
			var returnValue = new List<datiSezione>();
			try
			{
				CivilDocument civilDoc = CivilApplication.ActiveDocument;
				var tr = m_TransactionManager.TopTransaction;
				{
					var groupIds = m_Alignment.GetSampleLineGroupIds();
					for (int i = 0; i < groupIds.Count; i++)
					{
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
											// The exact type comparison keeps only CorridorSection
											// instances; every other section kind is skipped.
											if (tipSez == typeof(CorridorSection))
											{
												using (var corSection = tr.GetObject(secIds[k], OpenMode.ForWrite) as CorridorSection)
												{
													var corId = corSection.GetCorridor();
													var corr = tr.GetObject(corId, OpenMode.ForWrite) as Corridor;
													// Only the corridor's first baseline is read, so
													// links from any other baseline are not counted.
													var loCorridor = corr.Baselines.First().GetAppliedAssemblyAtStation(corSection.Station);

													foreach (var cod in listaCodici)
													{
														datiSezione rec;
														rec = new datiSezione();
														rec.stazione = line.Station;
														rec.sezione = corSection;
														rec.linea = line;
														rec.codice = cod;
														// A code absent from the assembly still produces a
														// record, whose links give a width of 0 in the
														// table.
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
				m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
			}
			return returnValue;
		}
	}
}
