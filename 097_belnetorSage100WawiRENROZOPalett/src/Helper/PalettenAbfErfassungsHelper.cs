/*
 * Moves a document line's PalettePosReference data between the pallet data providers, the line's
 * GARRITIXProperties bag and a DataContainer exchanged with the UI. AfterLoad and Prepare put a
 * PalettePosReferenceCollection under "belnetorPalettePositionReferencen".
 * BelegPositionToContainerPosition turns that collection and the
 * "belnetorPalettePositionReferencenDeleted" collection into PalettenUI rows in the container, and
 * ContainerPositionToBelegPosition reads such rows back and rebuilds both collections. Execute
 * applies the PalettenUI list under "BelnetorPositionPalettenUI" to the line's LagerPosition
 * quantities and recalculates the line, and AfterSave clears the rows' Dirty flags. The class
 * keeps no fields, so all state between calls lives in those property keys, and the order in which
 * the host calls these methods decides what each one finds. Most methods log any exception through
 * TraceLog and rethrow it unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Helpers;
using BelnetorPaletten = belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using PalettePosReferenceCollection = belnetor.OfficeLine.Integration.Paletten.PalettePosReferenceCollection;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Conversion = Renlarex.Core.Tools.ConversionHelper;
using RtdConversion = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion;
using PalettePosReference = belnetor.OfficeLine.Integration.Paletten.PalettePosReference;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
	public static class PalettenAbfErfassungsHelper
	{
		/// <summary>
		/// Returns the BelegartHelper answer for the document's Kennzeichen and Erfassungsart. An
		/// exception is logged and rethrown rather than treated as false.
		/// </summary>
		public static bool Validate(Mandant mandant, Beleg beleg)
		{
			try
			{
				// Prüfung ob bei der Belegart VEs angelegt werden
				bool erfassung = BelegartHelper.VersandeinheitenErfassung(mandant, beleg.Kennzeichen, beleg.Erfassungsart);
				return erfassung;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}

		
		/// <summary>
		/// Line-level gate used by Prepare, AfterSave and AfterLoad: true only when PalettenHelper
		/// reports the line's Artikelnummer as a VE article.
		/// </summary>
		public static bool Validate(Mandant mandant, Beleg beleg, BelegPosition pos)
		{
			try
			{
				return PalettenHelper.IstVersandeinheitenArtikel(mandant, pos.Artikelnummer);
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		public static void Prepare(Mandant mandant, Beleg beleg, BelegPosition pos)
		{
			try
			{
				// Lines whose article is not a VE article are left untouched, so no reference
				// collection is written for them.
				if (!PalettenAbfErfassungsHelper.Validate(mandant, beleg, pos)) return;

                // The stock lookup defaults to FREIGEGEBEN units, and only an explicit
                // BelnetorPositionPalettenMitFreigabe property can switch it to UNBEKANNT.
                bool mitPalettenFreigabe = true;
                if (pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenMitFreigabe"))
                	mitPalettenFreigabe = Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"]);
                
				// Starts from the references already stored for the line, each given a
				// MengeCalculator built from the line's units.
				PalettePosReferenceCollection palPosRefs = GetPalettePosReferenceBelegposition(mandant, beleg, pos);
                PalettePosReferenceCollection lagerPosRefs = GetPalettePosReferenceBestand(mandant, beleg, pos, mitPalettenFreigabe);

                // Adds stock references whose CollectionKey is not yet present. The check runs
                // against the growing palPosRefs, so a key repeated in the stock result is also
                // taken once. For example, stored keys A and B with stock keys B, C and C yield A,
                // B and C, with the stored B kept.
                lagerPosRefs.ForEach(p =>
                {
                    if (!palPosRefs.Any(o => o.CollectionKey == p.CollectionKey))
                        palPosRefs.Add(p);
                });
               
                // This read has no ExistParameter guard, so the key must already be set, as
                // ContainerPositionToBelegPosition and Execute do.
                palPosRefs.IstManuell = Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"]);
                // Replaces whatever collection the line held under this key.
                // BelegPositionToContainerPosition later reads it to build the UI rows.
                pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Applies the edited PalettenUI rows to the line. It rebuilds the stored references per
		/// LagerPosition, derives each LagerPosition's and the line's MengeBasis from them,
		/// recalculates the line, and writes the reference collections and flags back to
		/// GARRITIXProperties.
		/// </summary>
		public static void Execute(Mandant mandant, Beleg beleg, BelegPosition pos)
		{
			try
			{
				// Without a UI list there is nothing to apply, and the method changes nothing.
				if (!pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenUI")) return;
				List<PalettenUI> palettenUI = pos.GARRITIXProperties.ObjectValues["BelnetorPositionPalettenUI"] as List<PalettenUI>;
				// Dirty is refreshed only when the key already exists, and it is set from whether
				// any row is dirty.
				if (pos.GARRITIXProperties.ExistParameter("Dirty"))
					pos.GARRITIXProperties.ShortValues["Dirty"] = Conversion.ToInt16(palettenUI.Any(p => p.Dirty));
				// These are loaded from the provider rather than from GARRITIXProperties, so
				// references that no UI row mentions keep their stored values and still count in
				// the quantity merge below.
				PalettePosReferenceCollection palPosRefs = BelnetorPaletten.PalPosReferenceDataProvider.GetPalPosReferencen(mandant, pos);
				PalettePosReferenceCollection palPosRefsDeleted = new PalettePosReferenceCollection();
				// Returns after the Dirty refresh but before any quantity change when no row is
				// dirty or manual. The line's quantities and stored collections then stay as they
				// were.
				if (!palettenUI.Any(p => p.Dirty || p.IstManuell)) return;

				//Nach Lagerplätzen Pos Referenzen auflösen und neu anlegen
				foreach (LagerPosition lagerpos in pos.Lagerplatz)
				{
					// Only rows on this LagerPosition's PlatzHandle are applied here, so a row
					// whose PlatzID matches no LagerPosition on the line is ignored.
					foreach (PalettenUI ui in palettenUI.Where(p => p.PlatzID == lagerpos.PlatzHandle))
					{
						// The key fields build a reference whose CollectionKey tells which stored
						// reference the row replaces.
						PalettePosReference palPosRef = new PalettePosReference(
							ui.Versandeinheit, ui.Belegjahr, 
							ui.StID, ui.Artikelnummer, 
							ui.AuspraegungId, ui.Charge);
						if (!ui.Deleted)
						{
							// The stored reference with the same CollectionKey is dropped first. A
							// row with Menge 0 or less therefore removes the reference without
							// adding a new one.
							if (palPosRefs.Any(p => p.CollectionKey == palPosRef.CollectionKey)) palPosRefs.Remove(p => p.CollectionKey == palPosRef.CollectionKey);
							if (ui.Menge > 0.0M)
							{
								palPosRef.PlatzId = ui.PlatzID;
								// Here both MengeBasisBestand and the reserved quantities take the
								// row's Menge, whereas ContainerPositionToBelegPosition takes
								// MengeBasisBestand from the row's Bestand.
								palPosRef.MengeBasisBestand = ui.Menge;
								palPosRef.ReservedLagerPos.MengeBasis = ui.Menge;
								palPosRef.ReservedLagerPos.Menge = ui.Menge;
								if (!String.IsNullOrWhiteSpace(ui.Charge))
								{
									// A charge yields a single ChargenEintrag that carries the
									// whole row quantity on the row's place and is shared with
									// ReservedLagerPos.
									palPosRef.Chargen = new ChargenEintragCollection();
									palPosRef.Chargen.Add(new ChargenEintrag() { Charge = ui.Charge, Menge = ui.Menge, PlatzId = ui.PlatzID });
									palPosRef.ReservedLagerPos.ChargenCollection = palPosRef.Chargen;
								}
								if (!String.IsNullOrWhiteSpace(ui.Seriennummern))
								{
									palPosRef.SerienNrEintraege = new SeriennummernEintragCollection();
									// Serial numbers arrive as one ';'-joined string, the form
									// PalPosRefsToPalettenUI produces. Empty entries are dropped,
									// so "A;B;" gives A and B.
									List<String> snrs = ui.Seriennummern.Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
									foreach(String snr in snrs) 
										palPosRef.SerienNrEintraege.Add(new SeriennummernEintrag() { Seriennummer = snr, IstZugeordnet = true });
									palPosRef.ReservedLagerPos.SeriennummernEintraege = palPosRef.SerienNrEintraege;
								}
								palPosRefs.Add(palPosRef);
							}
						}
						else
						{
							// A deleted row replaces an earlier deleted entry with the same
							// CollectionKey, so each key appears once in palPosRefsDeleted.
							if (palPosRefsDeleted.Any(p => p.CollectionKey == palPosRef.CollectionKey)) palPosRefsDeleted.Remove(p => p.CollectionKey == palPosRef.CollectionKey);
							palPosRefsDeleted.Add(palPosRef);
						}
					}
					LagerPosition lpos = new LagerPosition();
					// Merges the reserved storage positions of the references for this storage
					// location only.
					palPosRefs.Where(p => p.PlatzId == lagerpos.PlatzHandle).ToList().ForEach(p => { lpos = lpos.Merge(p.ReservedLagerPos); });
					// The place's MengeBasis is overwritten with the merged value, which includes
					// stored references that no UI row touched. With no reference left on the
					// place, it takes the fresh LagerPosition's MengeBasis.
					lagerpos.MengeBasis = lpos.MengeBasis;
				}
				// The line's MengeBasis is rebuilt as the sum over all its LagerPosition entries;
				// for example, places at 8 and 2 give 10.
				pos.MengeBasis = 0.0M;
				foreach (LagerPosition lpos in pos.Lagerplatz) pos.MengeBasis += lpos.MengeBasis;
				// RefreshMenge runs before UpdateVorPosReferenzen, which caps reference quantities
				// against pos.Menge, and before Calculate.
				pos.RefreshMenge(false);
				UpdateVorPosReferenzen(pos);
				pos.Calculate();
				if (palettenUI.Any(p => p.Dirty || p.IstManuell)) palPosRefs.IstManuell = true;
				// Both collections and the flags are written back so
				// BelegPositionToContainerPosition can rebuild the UI rows. Leer is set when no
				// reference remains.
				pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;
				pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencenDeleted"] = palPosRefsDeleted;
				pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = Conversion.ToDBBoolean(palPosRefs.IstManuell);
				pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = Conversion.ToDBBoolean(!palPosRefs.Any());
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// After a save, marks all UI rows of each VE article line that has a UI list as clean. The
		/// next Execute then returns early for such a line unless one of its rows is IstManuell.
		/// </summary>
		public static void AfterSave(Mandant mandant, Beleg beleg)
		{
			try
			{
                foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					if (!Validate(mandant, beleg, pos)) continue;
					if (!pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenUI")) continue;
					var palettenUI = pos.GARRITIXProperties.ObjectValues["BelnetorPositionPalettenUI"] as List<PalettenUI>;
					palettenUI.ForEach(p => p.Dirty = false);
				}
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}

		/// <summary>
		/// After loading, puts a fresh reference collection on each VE article line, chosen by the
		/// document's SpeicherstatusOld.
		/// </summary>
		public static void AfterLoad(Mandant mandant, Beleg beleg)
		{
			try
			{
				foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
				{
					if (!Validate(mandant, beleg, pos)) continue;
					PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();
					// A new or unchanged document takes the stored references as they are and
					// marks them manual.
					if (beleg.DataServiceTransfer.SpeicherstatusOld == BelegSpeicherstatus.NeuOderUnveraendert)
					{
						palPosRefs.AddRange(BelnetorPaletten.PalPosReferenceDataProvider.GetPalPosReferencen(mandant, pos));
						palPosRefs.IstManuell = true;
					}
					else if (beleg.DataServiceTransfer.SpeicherstatusOld == BelegSpeicherstatus.Geaendert) // editiert
					{
						// An edited document rebuilds the references from the line's palettes,
						// ordered by Shippingunit, without the manual flag.
						palPosRefs.AddRange(GetPalettenBelegposition(mandant, beleg, pos));
					}
					// Any other status leaves the collection empty. The collection is written in
					// every case and replaces what the line held.
					pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;
				}
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Collects stock references for each LagerPosition of the line, matching article,
		/// AuspraegungsHandle, place, charges and serial numbers, ordered by Datum. Under the
		/// Bestandsfortschreibungsfrei LagerWirkung it returns an empty collection without
		/// querying.
		/// </summary>
		private static PalettePosReferenceCollection GetPalettePosReferenceBestand(Mandant mandant, Beleg beleg, BelegPosition pos, bool mitPalettenFreigabe)
		{
			try
			{
				BelnetorPaletten.PalettenManager pManager = BelnetorPaletten.BasicFunctions.GetPalettenManager(mandant, beleg);
				PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();
                if (pManager.BehaviorConfig.LagerWirkung != belnetor.OfficeLine.Integration.Paletten.PalettenEnum.PalLagerWirkung.Bestandsfortschreibungsfrei)
				{
					foreach (LagerPosition lagerpos in pos.Lagerplatz)
					{
						// The two calls differ only in the status filter: FREIGEGEBEN when
						// mitPalettenFreigabe is set, otherwise UNBEKANNT. Results of all places
						// are appended without deduplication, and Prepare drops repeated keys.
						if (mitPalettenFreigabe) palPosRefs.AddRange(
							BelnetorPaletten.PalPosReferenceDataProvider.GetBestand(mandant, pos.Artikelnummer, pos.AuspraegungsHandle, 
                                lagerpos.PlatzHandle, 0.0M, lagerpos.ChargenCollection, lagerpos.SeriennummernEintraege, 
                                BelnetorPaletten.abaEnumPal.PalettenPosRefSortEnum.Datum, 
                                belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN, 0));
						else palPosRefs.AddRange(
                            BelnetorPaletten.PalPosReferenceDataProvider.GetBestand(
                                mandant, pos.Artikelnummer, pos.AuspraegungsHandle, 
                                lagerpos.PlatzHandle, 0.0M, lagerpos.ChargenCollection, 
                                lagerpos.SeriennummernEintraege, 
                                BelnetorPaletten.abaEnumPal.PalettenPosRefSortEnum.Datum, 
                                belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.UNBEKANNT, 0));
					}
				}
				return palPosRefs;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Loads the line's stored references and attaches to each one a MengeCalculator built from
		/// the line's units, decimal places and conversion factors. PalPosRefsToPalettenUI later
		/// reads DezimalstellenBasis from it.
		/// </summary>
		private static PalettePosReferenceCollection GetPalettePosReferenceBelegposition(Mandant mandant, Beleg beleg, BelegPosition pos)
		{
			try
			{
				PalettePosReferenceCollection palPosRefsBP = new PalettePosReferenceCollection();
				palPosRefsBP.AddRange(BelnetorPaletten.PalPosReferenceDataProvider.GetPalPosReferencen(mandant, pos));
				foreach (PalettePosReference pr in palPosRefsBP)
				{
					pr.MengeCalculator = new belnetor.OfficeLine.Integration.MengeCalculator()
					{
						Basismengeneinheit = pos.BasisMengeneinheit,
						Verkaufsmengeneinheit = pos.HandelMengeneinheit,
						VerpackungseinheitVK = pos.VKVerpackungsMengeneinheit,
						Lagermengeneinheit = String.Empty,
						DezimalstellenBasis = pos.MengeBasisNks,
						DezimalstellenVK = pos.MengeHandelNks,
						DezimalstellenLager = pos.MengeLagerNks,
						UmrechnungsfaktorVK = pos.UmrechnungsfaktorHandelME,
						UmrechnungsfaktorVPVK = pos.VKUmrechnungsfaktorVerpackungsME,
						UmrechnungsfaktorLME = pos.UmrechnungsfaktorLagerME
					};
				}
				return palPosRefsBP;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Builds references from the palettes recorded for the line, ordered by Shippingunit.
		/// AfterLoad uses this for edited documents.
		/// </summary>
		private static PalettePosReferenceCollection GetPalettenBelegposition(Mandant mandant, Beleg beleg, BelegPosition pos)
		{
			try
			{
				PalettePosReferenceCollection palettenUpdated = new PalettePosReferenceCollection();
				BelnetorPaletten.PalettenCollection paletten = BelnetorPaletten.PalettenDataProvider.GetPaletten(mandant, pos);
				palettenUpdated = paletten.ToPalPosReferenceCollection(BelnetorPaletten.abaEnumPal.PalettenPosRefSortEnum.Shippingunit);
				return palettenUpdated;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Removes references by PlatzId: with conditionEqual it removes those on platzId,
		/// otherwise it removes all others.
		/// </summary>
		private static void DeleteRefsByLagerPlatz(PalettePosReferenceCollection palPosRefs, Int32 platzId, Boolean conditionEqual)
		{
			// Walks backwards so RemoveAt never shifts an index not yet visited. A forward loop
			// would skip the element after each removal.
			for (Int32 i = palPosRefs.Count - 1; i >= 0; i--)
			{
				if (conditionEqual) { if (palPosRefs[i].PlatzId == platzId) palPosRefs.RemoveAt(i); }
				else { if (palPosRefs[i].PlatzId != platzId) palPosRefs.RemoveAt(i); }
			}
		}

		/// <summary>
		/// Aligns the line's VorgangspositionsReferenzen with its current quantity. A line with a
		/// single reference copies Menge and MengeBasis to it, and then every reference's Menge is
		/// capped so each level group sums to at most pos.Menge.
		/// </summary>
		private static void UpdateVorPosReferenzen(BelegPosition pos)
		{
			if (pos.VorgangspositionsReferenzen.Count > 0)
			{
				// With several references the quantities are not copied; they are only capped
				// below.
				if (!pos.HatMehrereVorgangspositionsReferenzen)
				{
					foreach (BelegVorgangspositionsReferenz vpr in pos.VorgangspositionsReferenzen)
					{
						vpr.Menge = pos.Menge;
						vpr.MengeBasis = pos.MengeBasis;
					}
				}
				// Keeps one running sum per level group. A reference falls in the group of the
				// first ReferenzEbene among 2 to 5 that is 0, and any reference with
				// ReferenzEbene5 set falls in the last group.
				decimal newVPosRefsRef2Sum = 0.0M;
				decimal newVPosRefsRef3Sum = 0.0M;
				decimal newVPosRefsRef4Sum = 0.0M;
				decimal newVPosRefsRef5Sum = 0.0M;
				decimal newVPosRefsRef6Sum = 0.0M;
				foreach (BelegVorgangspositionsReferenz vpr in pos.VorgangspositionsReferenzen)
				{
					if (vpr.ReferenzEbene2 == 0)
					{
						// Take pos.Menge 10 and three level-2 references of 6, 7 and 3. The first
						// stays 6 (sum 6), the second is cut to 4 (sum 10) and the third to 0.
						// Only Menge is capped; MengeBasis keeps its value.
						if (newVPosRefsRef2Sum + vpr.Menge > pos.Menge)
							vpr.Menge = pos.Menge - newVPosRefsRef2Sum;
						newVPosRefsRef2Sum += vpr.Menge;
					}
					else if (vpr.ReferenzEbene3 == 0)
					{
						if (newVPosRefsRef3Sum + vpr.Menge > pos.Menge)
							vpr.Menge = pos.Menge - newVPosRefsRef3Sum;
						newVPosRefsRef3Sum += vpr.Menge;
					}
					else if (vpr.ReferenzEbene4 == 0)
					{
						if (newVPosRefsRef4Sum + vpr.Menge > pos.Menge)
							vpr.Menge = pos.Menge - newVPosRefsRef4Sum;
						newVPosRefsRef4Sum += vpr.Menge;
					}
					else if (vpr.ReferenzEbene5 == 0)
					{
						if (newVPosRefsRef5Sum + vpr.Menge > pos.Menge)
							vpr.Menge = pos.Menge - newVPosRefsRef5Sum;
						newVPosRefsRef5Sum += vpr.Menge;
					}
					else if (vpr.ReferenzEbene5 != 0)
					{
						if (newVPosRefsRef6Sum + vpr.Menge > pos.Menge)
							vpr.Menge = pos.Menge - newVPosRefsRef6Sum;
						newVPosRefsRef6Sum += vpr.Menge;
					}
				}
			}
		}

		#region Mapping UI

		/// <summary>
		/// Turns references into UI rows, one per distinct Key with the first occurrence kept. Each
		/// row gets the given deleted value and the collection's IstManuell.
		/// </summary>
		public static List<PalettenUI> PalPosRefsToPalettenUI(Mandant mandant, BelegPosition pos, PalettePosReferenceCollection palPosRefs, Boolean deleted)
		{
			List<PalettenUI> palettenUI = new List<PalettenUI>();
			foreach (PalettePosReference palPosRef in palPosRefs)
			{
				// Menge comes from the reserved quantity, while Bestand shows MengeBasisBestand.
				// MengeNks needs the reference's MengeCalculator, as set by
				// GetPalettePosReferenceBelegposition.
				PalettenUI paletteUI = new PalettenUI()
				{
					Versandeinheit = palPosRef.Versandeinheit, 
					VersandeinheitFormatiert = palPosRef.Versandeinheit, 
					Belegjahr = palPosRef.BelegJahr, 
					StID = palPosRef.StId, 
					Artikelnummer = palPosRef.Artikelnummer, 
					AuspraegungId = palPosRef.AuspraegungId, 
					Menge = palPosRef.ReservedLagerPos.MengeBasis, 
					Mengeneinheit = pos.BasisMengeneinheit, 
					MengeNks = palPosRef.MengeCalculator.DezimalstellenBasis, 
					Bestand = palPosRef.MengeBasisBestand, 
					PlatzID = palPosRef.PlatzId, 
					Charge = palPosRef.Charge, 
					Deleted = deleted
				};
				// The palette is looked up per reference to read its FreigabeStatus and, for
				// deleted rows, LagerPlatzIdOld.
				BelnetorPaletten.PalettenManager pManager = BelnetorPaletten.BasicFunctions.GetPalettenManager(mandant, pos.Parent);
				BelnetorPaletten.Palette palette = pManager.GetPalette(palPosRef.Versandeinheit, palPosRef.BelegJahr);
				// Each serial number is appended with a trailing ';', so A and B add "A;B;".
				// Execute and ContainerPositionToBelegPosition split this string back.
				foreach (SeriennummernEintrag snr in palPosRef.SerienNrEintraege) paletteUI.Seriennummern += snr.Seriennummer + ";";
				// Known statuses map to German labels, and any other value leaves FreigabeStatus
				// at its default.
				switch (palette.FreigabeStatus)
				{
					case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.UNBEKANNT:
						paletteUI.FreigabeStatus = "Unbekannt";
						break;
					case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.GESPERRT:
						paletteUI.FreigabeStatus = "Gesperrt";
						break;
					case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.UNBEPROBT:
						paletteUI.FreigabeStatus = "Unbeprobt";
						break;
					case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.FREIGEGEBEN:
						paletteUI.FreigabeStatus = "Freigegeben";
						break;
					case belnetor.OfficeLine.Integration.abaEnum.abaFREIGABE_STATUS.SONDERFREIGABE:
						paletteUI.FreigabeStatus = "Sonderfreigabe";
						break;
					default:
						break;
				}
				// A deleted row shows the palette's previous place instead of the reference's
				// place.
				if (deleted) paletteUI.PlatzID = palette.LagerPlatzIdOld;
				// Places with PlatzID 0 or below are not looked up, and a missing Lagerplaetze
				// entry leaves Lagerkennung and Kurzbezeichnung unset.
				if (paletteUI.PlatzID > 0)
				{
					LagerplaetzeItem lagerplatz = mandant.MainDevice.Entities.Lagerplaetze.GetItem(paletteUI.PlatzID, mandant.Id);
					if (lagerplatz != null)
					{
						paletteUI.Lagerkennung = lagerplatz.Lagerkennung;
						paletteUI.Kurzbezeichnung = lagerplatz.Kurzbezeichnung;
					}
				}
				paletteUI.IstManuell = palPosRefs.IstManuell;
				if (!palettenUI.Any(p => p.Key == paletteUI.Key)) palettenUI.Add(paletteUI);
			}
			return palettenUI;
		}
		
		/// <summary>
		/// Reads the UI container for a line back into GARRITIXProperties. It copies the flags,
		/// stores the PalettenUI rows, rebuilds the active and deleted reference collections from
		/// them and renews the stored references.
		/// </summary>
		public static void ContainerPositionToBelegPosition(Mandant mandant, BelegPosition pos, Renlarex.Core.Data.DataContainer containerPos)
		{
			try
			{
				// Missing fields get defaults: -1 for BelnetorPalettePosReferencenLeer, Canceled
				// and Dirty, 0 for the manual and freigabe flags, and empty strings for the texts.
				if (containerPos.ContainsField("BelnetorPalettenInfoText")) pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"] = containerPos.GetValue<String>("BelnetorPalettenInfoText");
				else pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"] = String.Empty;
				if (containerPos.ContainsField("BelnetorPalettePosReferencenLeer")) pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = Conversion.ToDBBoolean(containerPos.GetValue<Boolean>("BelnetorPalettePosReferencenLeer"));
				else pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = -1;
				if (containerPos.ContainsField("BelnetorPalettePosReferencenManuell")) pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = Conversion.ToDBBoolean(containerPos.GetValue<Boolean>("BelnetorPalettePosReferencenManuell"));
				else pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = (short)0;
				if (containerPos.ContainsField("BelnetorPositionPalettenMitFreigabe"))
					pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"] = Conversion.ToDBBoolean(containerPos.GetValue<Boolean>("BelnetorPositionPalettenMitFreigabe"));
				else pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"] = (short)0;
				if (containerPos.ContainsField("Canceled")) pos.GARRITIXProperties.ShortValues["Canceled"] = Conversion.ToDBBoolean(containerPos.GetValue<Boolean>("Canceled"));
				else pos.GARRITIXProperties.ShortValues["Canceled"] = -1;
				if (containerPos.ContainsField("CanceledMessage")) pos.GARRITIXProperties.StringValues["CanceledMessage"] = containerPos.GetValue<String>("CanceledMessage");
				else pos.GARRITIXProperties.StringValues["CanceledMessage"] = String.Empty;
				if (containerPos.ContainsField("Dirty")) pos.GARRITIXProperties.ShortValues["Dirty"] = Conversion.ToDBBoolean(containerPos.GetValue<Boolean>("Dirty"));
				else pos.GARRITIXProperties.ShortValues["Dirty"] = -1;
				List<PalettenUI> palettenUI = null;
				if (containerPos.ContainsChild("BelnetorPositionPalettenUI")) palettenUI = PalettenUIDataContainerToPalettenUI(mandant, containerPos.GetChild<Renlarex.Core.Data.DataContainerSet>("BelnetorPositionPalettenUI"));
				// An absent child and an empty child set both end as an empty list, since the
				// reader returns null for an empty set.
				if (palettenUI == null) palettenUI = new List<PalettenUI>();
				pos.GARRITIXProperties.ObjectValues["BelnetorPositionPalettenUI"] = palettenUI;
				PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();
				palPosRefs.IstManuell = Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"]);
				foreach (LagerPosition lagerpos in pos.Lagerplatz)
				{
					// Active references come from undeleted rows on one of the line's places with
					// Menge above 0. The line's LagerPosition entries are not changed here.
					foreach (PalettenUI ui in palettenUI.Where(p => p.PlatzID == lagerpos.PlatzHandle && !p.Deleted))
					{
						PalettePosReference palPosRef = new PalettePosReference(
							ui.Versandeinheit, ui.Belegjahr, 
							ui.StID, ui.Artikelnummer, 
							ui.AuspraegungId, ui.Charge);
						if (ui.Menge > 0.0M)
						{
							palPosRef.PlatzId = ui.PlatzID;
							// MengeBasisBestand takes the row's Bestand, and the reserved
							// quantities take its Menge.
							palPosRef.MengeBasisBestand = ui.Bestand;
							palPosRef.ReservedLagerPos.MengeBasis = ui.Menge;
							palPosRef.ReservedLagerPos.Menge = ui.Menge;
							if (!String.IsNullOrWhiteSpace(ui.Charge))
							{
								palPosRef.Chargen = new ChargenEintragCollection();
								palPosRef.Chargen.Add(new ChargenEintrag() { Charge = ui.Charge, Menge = ui.Menge, PlatzId = ui.PlatzID });
								palPosRef.ReservedLagerPos.ChargenCollection = palPosRef.Chargen;
							}
							if (!String.IsNullOrWhiteSpace(ui.Seriennummern))
							{
								palPosRef.SerienNrEintraege = new SeriennummernEintragCollection();
								List<String> snrs = ui.Seriennummern.Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
								foreach(String snr in snrs) 
									palPosRef.SerienNrEintraege.Add(new SeriennummernEintrag() { Seriennummer = snr, IstZugeordnet = true });
								palPosRef.ReservedLagerPos.SeriennummernEintraege = palPosRef.SerienNrEintraege;
							}
							palPosRefs.Add(palPosRef);
						}
					}
				}
				// This is called with the line and the manual flag only; the rebuilt palPosRefs is
				// not passed to it.
				BelnetorPaletten.PalPosReferenceDataProvider.RenewPalPosReferencen(mandant, pos, palPosRefs.IstManuell);
				pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;
				PalettePosReferenceCollection palPosRefsDeleted = new PalettePosReferenceCollection();
				palPosRefsDeleted.IstManuell = Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"]);
				{
					// Not filtered by storage location; each matching row is added once.
					foreach (PalettenUI ui in palettenUI.Where(p => p.Deleted || p.Bestand == 0.0M))
					{
						// Rows with Bestand 0 are included here even when Deleted is false. No
						// charge or serial numbers are carried into these references.
						PalettePosReference palPosRef = new PalettePosReference(
							ui.Versandeinheit, ui.Belegjahr, 
							ui.StID, ui.Artikelnummer, 
							ui.AuspraegungId, ui.Charge);
						palPosRef.PlatzId = ui.PlatzID;
						palPosRef.MengeBasisBestand = ui.Bestand;
						palPosRef.ReservedLagerPos.MengeBasis = ui.Menge;
						palPosRef.ReservedLagerPos.Menge = ui.Menge;
						palPosRefsDeleted.Add(palPosRef);
					}
				}
				pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencenDeleted"] = palPosRefsDeleted;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Reads PalettenUI rows from a DataContainerSet, keeping the first row per Key. It returns
		/// null, not an empty list, when the set has no entries.
		/// </summary>
		private static List<PalettenUI> PalettenUIDataContainerToPalettenUI(Mandant mandant, Renlarex.Core.Data.DataContainerSet dtoPaletten)
		{
			try
			{
				List<PalettenUI> paletten = null;
				if (dtoPaletten.Count > 0)
				{
					paletten = new List<PalettenUI>();
					foreach (Renlarex.Core.Data.DataContainer dtoPalette in dtoPaletten)
					{
						PalettenUI palette = new PalettenUI();
						palette.Versandeinheit = dtoPalette.GetValue<String>("Versandeinheit");
						palette.VersandeinheitFormatiert = dtoPalette.GetValue<String>("VersandeinheitFormatiert");
						// Belegjahr and MengeNks arrive as Int32 and are narrowed to Int16, the
						// reverse of the widening in PalettenUIToPalettenUIDataContainer.
						palette.Belegjahr = Conversion.ToInt16(dtoPalette.GetValue<Int32>("Belegjahr"));
						palette.StID = dtoPalette.GetValue<Int32>("StID");
						palette.Lagerkennung = dtoPalette.GetValue<String>("Lagerkennung");
						palette.PlatzID = dtoPalette.GetValue<Int32>("PlatzID");
						palette.Kurzbezeichnung = dtoPalette.GetValue<String>("Kurzbezeichnung");
						palette.Bestand = dtoPalette.GetValue<Decimal>("Bestand");
						palette.Menge = dtoPalette.GetValue<Decimal>("Menge");
						palette.Mengeneinheit = dtoPalette.GetValue<String>("Mengeneinheit");
						palette.MengeNks = Conversion.ToInt16(dtoPalette.GetValue<Int32>("MengeNks"));
						palette.GUID = dtoPalette.GetValue<String>("GUID");
						palette.Dirty = dtoPalette.GetValue<Boolean>("Dirty");
						palette.Deleted = dtoPalette.GetValue<Boolean>("Deleted");
						palette.Artikelnummer = dtoPalette.GetValue<String>("Artikelnummer");
						palette.AuspraegungId = dtoPalette.GetValue<Int32>("AuspraegungId");
						palette.Charge = dtoPalette.GetValue<String>("Charge");
						palette.Seriennummern = dtoPalette.GetValue<String>("Seriennummern");
						palette.FreigabeStatus = dtoPalette.GetValue<String>("FreigabeStatus");
						palette.IstManuell = dtoPalette.GetValue<Boolean>("IstManuell");
						if (!paletten.Any(p=>p.Key == palette.Key)) paletten.Add(palette);
					}
				}
				return paletten;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Writes the line's active and deleted references into the container. Active rows come
		/// first and win on a Key clash. It also refreshes the empty flag, the manual flag and the
		/// info text, counting only undeleted rows with a quantity above zero.
		/// </summary>
		public static void BelegPositionToContainerPosition(Mandant mandant, BelegPosition pos, Renlarex.Core.Data.DataContainer containerPos)
		{
			try
			{
				PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();
				// The as cast gives null when the stored object is not a
				// PalettePosReferenceCollection.
				if (pos.GARRITIXProperties.ExistParameter("belnetorPalettePositionReferencen")) palPosRefs = pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] as PalettePosReferenceCollection;
				List<PalettenUI> palettenUI = PalPosRefsToPalettenUI(mandant, pos, palPosRefs, false);
				PalettePosReferenceCollection palPosRefsDeleted = new PalettePosReferenceCollection();
				if (pos.GARRITIXProperties.ExistParameter("belnetorPalettePositionReferencenDeleted")) palPosRefsDeleted = pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencenDeleted"] as PalettePosReferenceCollection;
				foreach(PalettenUI paletteUIDeleted in PalPosRefsToPalettenUI(mandant, pos, palPosRefsDeleted, true))
				{
					if (!palettenUI.Any(p => p.Key == paletteUIDeleted.Key)) palettenUI.Add(paletteUIDeleted);	
				}
				containerPos.SetChild("BelnetorPositionPalettenUI", PalettenUIToPalettenUIDataContainer(mandant, palettenUI));
				// Only undeleted rows with Menge above 0 count. Rows with Menge 2, 0 and 5 plus
				// one deleted row give Leer false and "Anzahl VE: 2".
				pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = Conversion.ToDBBoolean(!palettenUI.Where(p => p.Menge > 0 && !p.Deleted).Any());
				pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = Conversion.ToDBBoolean(palPosRefs.IstManuell);
				pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"] = String.Format("Anzahl VE: {0}", palettenUI.Where(p => p.Menge > 0 && !p.Deleted).Count());
				// The properties just written are copied into the container as booleans, and the
				// else branches supply defaults when a key is absent.
				if (pos.GARRITIXProperties.ExistParameter("BelnetorPalettenInfoText")) containerPos.Fill("BelnetorPalettenInfoText", pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"]);
				else containerPos.Fill("BelnetorPalettenInfoText", String.Empty);
				if (pos.GARRITIXProperties.ExistParameter("BelnetorPalettePosReferencenLeer")) containerPos.Fill("BelnetorPalettePosReferencenLeer", RtdConversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"]));
				else containerPos.Fill("BelnetorPalettePosReferencenLeer", -1);
				if (pos.GARRITIXProperties.ExistParameter("BelnetorPalettePosReferencenManuell")) containerPos.Fill("BelnetorPalettePosReferencenManuell", RtdConversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"]));
				else containerPos.Fill("BelnetorPalettePosReferencenManuell", 0);
				if (pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenMitFreigabe")) containerPos.Fill("BelnetorPositionPalettenMitFreigabe", RtdConversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"]));
				else containerPos.Fill("BelnetorPositionPalettenMitFreigabe", RtdConversion.ToBoolean(false));
				if (pos.GARRITIXProperties.ExistParameter("Canceled")) containerPos.Fill("Canceled", RtdConversion.ToBoolean(pos.GARRITIXProperties.ShortValues["Canceled"]));
				else containerPos.Fill("Canceled", RtdConversion.ToBoolean(false));
				if (pos.GARRITIXProperties.ExistParameter("CanceledMessage")) containerPos.Fill("CanceledMessage", pos.GARRITIXProperties.StringValues["CanceledMessage"]);
				else containerPos.Fill("CanceledMessage", String.Empty);
				if (pos.GARRITIXProperties.ExistParameter("Dirty")) containerPos.Fill("Dirty", RtdConversion.ToBoolean(pos.GARRITIXProperties.ShortValues["Dirty"]));
				else containerPos.Fill("Dirty", RtdConversion.ToBoolean(false));
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		
		/// <summary>
		/// Writes each PalettenUI row as a DataContainer, adding Key, a VersionStamp from the
		/// current time, a KeyValue from the Key and a UuidValue that is new on every call. A null
		/// list yields an empty set.
		/// </summary>
		private static Renlarex.Core.Data.DataContainerSet PalettenUIToPalettenUIDataContainer(Mandant mandant, List<PalettenUI> paletten)
		{
			try
			{
				Renlarex.Core.Data.DataContainerSet dtoPaletten = new Renlarex.Core.Data.DataContainerSet();
				if (paletten == null) return dtoPaletten;
				foreach (PalettenUI palette in paletten)
				{
					Renlarex.Core.Data.DataContainer dtoPalette = new Renlarex.Core.Data.DataContainer();
					dtoPalette.Fill("Versandeinheit", palette.Versandeinheit);
					dtoPalette.Fill("VersandeinheitFormatiert", palette.VersandeinheitFormatiert);
					dtoPalette.Fill("Belegjahr", Conversion.ToInt32(palette.Belegjahr));
					dtoPalette.Fill("StID", palette.StID);
					dtoPalette.Fill("Lagerkennung", palette.Lagerkennung);
					dtoPalette.Fill("PlatzID", palette.PlatzID);
					dtoPalette.Fill("Kurzbezeichnung", palette.Kurzbezeichnung);
					dtoPalette.Fill("Bestand", palette.Bestand);
					dtoPalette.Fill("Menge", palette.Menge);
					dtoPalette.Fill("Mengeneinheit", palette.Mengeneinheit);
					dtoPalette.Fill("MengeNks", Conversion.ToInt32(palette.MengeNks));
					dtoPalette.Fill("GUID", palette.GUID);
					dtoPalette.Fill("Key", palette.Key);
					dtoPalette.Fill("Dirty", palette.Dirty);
					dtoPalette.Fill("Deleted", palette.Deleted);
					dtoPalette.Fill("Artikelnummer", palette.Artikelnummer);
					dtoPalette.Fill("AuspraegungId", palette.AuspraegungId);
					dtoPalette.Fill("Charge", palette.Charge);
					dtoPalette.Fill("Seriennummern", palette.Seriennummern);
					dtoPalette.Fill("FreigabeStatus", palette.FreigabeStatus);
					dtoPalette.Fill("IstManuell", palette.IstManuell);
					dtoPalette.VersionStamp = StringExtensions.Base64Encode(DateTime.Now.ToString());
					dtoPalette.KeyValue = StringExtensions.Base64Encode(palette.Key);
					dtoPalette.UuidValue = Guid.NewGuid().ToString();
					if (!dtoPaletten.Contains(dtoPalette)) dtoPaletten.Add(dtoPalette);
				}
				return dtoPaletten;
			}
			catch (Exception e)
			{
				BelnetorPaletten.TraceLog.LogException(e);
				throw;
			}
		}
		#endregion Mapping UI
	}
}
