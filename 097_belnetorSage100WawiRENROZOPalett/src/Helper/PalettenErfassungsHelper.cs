/*
 * Handles pallet (shipping unit) entry for document positions. It decides whether a position's
 * article is pallet-relevant, builds the pallet references a position holds, recalculates storage
 * place and position quantities from the pallet rows edited on screen, and converts between
 * references, screen rows and data containers. All working state lives in the position's
 * GARRITIXProperties under fixed string keys, chiefly "belnetorPalettePositionReferencen",
 * "belnetorPalettePositionReferencenDeleted" and "BelnetorPositionPalettenUI". AfterLoad and
 * Prepare fill the reference list, and ContainerPositionToBelegPosition writes the screen rows
 * that Execute needs before it does anything. BelegPositionToContainerPosition turns the stored
 * references back into rows for the screen, and AfterSave clears the rows' Dirty flags.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;

using belnetor.Shared.Data;
using belnetor.OfficeLine.Integration;
using belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using belnetor.OfficeLine.Integration.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Belegerfassung;

using LP = Renlarex.OfficeLine.Wawi.LagerEngine;
using abaEnum = belnetor.OfficeLine.Integration.abaEnum;
using BasicFunctions = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    /// <summary>
    /// Holds only static methods and no fields. Methods share state only through the position's
    /// GARRITIXProperties, so a key name changed in one method must be changed in every method that
    /// reads or writes it.
    /// </summary>
    public class PalettenErfassungsHelper
    {
        /// <summary>
        /// Document-level check. It passes the document's Kennzeichen and Erfassungsart to
        /// BelegartHelper.VersandeinheitenErfassung and returns that answer unchanged.
        /// </summary>
        public static Boolean Validate(Mandant mandant, Beleg beleg)
        {
            try
            {
                Boolean istAktiv = BelegartHelper.VersandeinheitenErfassung(mandant, beleg.Kennzeichen, beleg.Erfassungsart);

                return istAktiv;
            }
            catch (Exception ex)
            {
                // Every method in this class logs the exception and rethrows it with a bare throw,
                // which keeps the original stack trace for the caller.
                TraceLog.LogException(ex);
                throw;
            }

        }

        /// <summary>
        /// Position-level check. The answer comes only from the article's user-defined field
        /// USER_IstPalettenArtikel, read through the mandant's main device connection and
        /// transaction. The document-type setting checked by the other overload is not consulted
        /// here.
        /// </summary>
        public static Boolean Validate(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                // The flag starts true, so the article lookup below always runs.
                Boolean istAktiv = true;

                // Artikel auf PalettenArtikel prüfen:
                if (istAktiv)
                {
                    // A missing article throws OfficeLineException 25020 instead of returning
                    // false. AfterSave and AfterLoad therefore stop at the first unknown article
                    // rather than skipping that position.
                    ArtikelItem dto = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, pos.Artikelnummer, true)
                        ?? throw new OfficeLineException(25020, "Artikel " + pos.Artikelnummer + " nicht gefunden.");

                    // The position counts as pallet-relevant only when the user field converts to
                    // true.
                    istAktiv = dto.UserDefinedFields["USER_IstPalettenArtikel"].Value.ToBoolean();
                }

                return istAktiv;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Builds the starting reference list for a pallet-relevant position from its persisted
        /// references plus the pallet stock on its storage places. It stores the result under
        /// "belnetorPalettePositionReferencen". For any other article it returns without touching
        /// the position.
        /// </summary>
        public static void Prepare(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                if (!Validate(mandant, beleg, pos))
                    return;

                // Stock is limited to released pallets unless the position carries
                // BelnetorPositionPalettenMitFreigabe with a false value. A missing parameter
                // means released pallets only.
                Boolean mitPalettenFreigabe = true;
                if (pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenMitFreigabe"))
                    mitPalettenFreigabe = pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"].ToBoolean();

                // Persisted references are loaded first, so that they win over stock entries in
                // the merge below.
                PalettePosReferenceCollection palPosRefs = GetPalettePosReferenceBelegposition(mandant, beleg, pos);
                // Per storage place, the stock query uses the release filter chosen above.
                PalettePosReferenceCollection palPosRefsBestand = GetPalettePosReferenceBestand(mandant, beleg, pos, mitPalettenFreigabe);

                // Prüfen, ob PalPosRef in Liste nicht vorhanden ist
                // wenn ja, dann hinzufügen
                palPosRefsBestand.ForEach(p =>
                {
                    // A stock reference is appended only when no entry with the same CollectionKey
                    // exists, so stock never replaces what the position already holds. Example:
                    // persisted {A, B} and stock {B, C} give {A, B as persisted, C}.
                    if (!palPosRefs.Any(o => o.CollectionKey == p.CollectionKey))
                        palPosRefs.Add(p);
                });

                // The manual flag is read from the position property, which
                // ContainerPositionToBelegPosition and Execute write.
                palPosRefs.IstManuell = pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"].ToBoolean();

                // Overwrites any reference list stored earlier, for example by AfterLoad.
                pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;
              
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Turns the screen pallet rows into references and recalculates quantities. It rebuilds
        /// each matching storage place quantity, the position's base quantity, its process
        /// references and its totals, then stores the active and the deleted references. It does
        /// nothing unless rows exist and at least one of them is dirty.
        /// </summary>
        public static void Execute(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                // The rows are written by ContainerPositionToBelegPosition, so Execute has no
                // effect on a position that has not been filled from a container.
                if (!pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenUI"))
                    return;

                List<PalettenUI> paletten = pos.GARRITIXProperties.ObjectValues["BelnetorPositionPalettenUI"] as List<PalettenUI>;
                // The Dirty property is updated only if it already exists. It then mirrors whether
                // any row has changed.
                if (pos.GARRITIXProperties.ExistParameter("Dirty"))
                    pos.GARRITIXProperties.ShortValues["Dirty"] = paletten.Any(p => p.Dirty).ToInt16();
                // With no changed rows, quantities and stored references stay as they are.
                // AfterSave clears the Dirty flags, so this early return is the usual path right
                // after a save.
                if (!paletten.Any(p => p.Dirty))
                    return;

                // Starts from the persisted references, not from the list Prepare stored in the
                // properties. References that no row touches are kept unchanged.
                PalettePosReferenceCollection palPosRefs = PalPosReferenceDataProvider.GetPalPosReferencen(mandant, pos);

                // The deleted collection is rebuilt on every run and holds only rows flagged
                // Deleted during this call.
                PalettePosReferenceCollection palPosRefsDeleted = new PalettePosReferenceCollection();

                // Only rows whose PlatzID equals one of the position's storage places are
                // processed. Rows on other places are ignored.
                foreach (LP.LagerPosition lagerpos in pos.Lagerplatz)
                {
                    // Each row on this place is turned into a reference.
                    foreach (PalettenUI p in paletten.Where(p => p.PlatzID == lagerpos.PlatzHandle))
                    {
                        // The reference's identity comes from the shipping unit, document year,
                        // StID, article, variant and charge. CollectionKey comparisons below rely
                        // on these values.
                        PalettePosReference palPosRef = new PalettePosReference(p.Versandeinheit, p.Belegjahr, p.StID, p.Artikelnummer, p.AuspraegungId, p.Charge);

                        // A row that is not deleted replaces any existing reference with the same
                        // key. A row with Menge 0 therefore only removes that reference and adds
                        // nothing back.
                        if (!p.Deleted)
                        {                            
                            // delete PPos from PPos-List if not changed...
                            if (palPosRefs.Any(o => o.CollectionKey == palPosRef.CollectionKey))
                                palPosRefs.Remove(o => o.CollectionKey == palPosRef.CollectionKey);

                            // EinlagerungsMenge
                            if (p.Menge > 0)
                            {
                                // The stock value is set to the entered quantity here.
                                // ContainerPositionToBelegPosition takes it from the row's Bestand
                                // instead.
                                palPosRef.PlatzId = p.PlatzID;
                                palPosRef.MengeBasisBestand = p.Menge;

                                // The reserved storage position gets the same value as base and
                                // entered quantity, so both are treated as base units.
                                palPosRef.ReservedLagerPos.MengeBasis = p.Menge;
                                palPosRef.ReservedLagerPos.Menge =  p.Menge;

                                // A charge becomes a single charge entry carrying the row's full
                                // quantity and place. The same collection is attached to the
                                // reserved storage position.
                                if (!String.IsNullOrWhiteSpace(p.Charge))
                                {
                                    palPosRef.Chargen = new LP.ChargenEintragCollection();

                                    palPosRef.Chargen.Add(new LP.ChargenEintrag
                                                          {
                                                              Charge = p.Charge,
                                                              Menge = p.Menge,
                                                              PlatzId = p.PlatzID
                                                         });

                                    palPosRef.ReservedLagerPos.ChargenCollection = palPosRef.Chargen;
                                }

                                // Serial numbers arrive as a ';'-separated string, and empty
                                // pieces are dropped. Example: "S1;;S2;" gives S1 and S2, each
                                // marked as assigned.
                                if (!String.IsNullOrWhiteSpace(p.Seriennummern))
                                {
                                    palPosRef.SerienNrEintraege = new LP.SeriennummernEintragCollection();

                                    // Splitting reverses the trailing-';' joining done in
                                    // PalPosRefsToPalettenUI.
                                    List<String> sn = p.Seriennummern.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).ToList();
                                    foreach (String s in sn)
                                        palPosRef.SerienNrEintraege.Add(new LP.SeriennummernEintrag { Seriennummer = s, IstZugeordnet = true });

                                    palPosRef.ReservedLagerPos.SeriennummernEintraege = palPosRef.SerienNrEintraege;
                                }

                                // The reference is added back with the row's current values. It
                                // goes after the removal above, so each key appears at most once.
                                palPosRefs.Add(palPosRef);
                            }
                        }
                        else
                        {
                            // delete PPos from PPos-List if not changed...                            
                            if (palPosRefsDeleted.Any(o => o.CollectionKey == palPosRef.CollectionKey))
                                palPosRefsDeleted.Remove(o => o.CollectionKey == palPosRef.CollectionKey);

                            // force auslagerungsmenge
                            palPosRefsDeleted.Add(palPosRef);
                        }
                    }

                    // Menge synchronisieren im Lagerplatz?
                    LP.LagerPosition lpos = new LP.LagerPosition();
                    // The references now on this place are combined, including persisted
                    // references that no row changed. References on other places do not count.
                    palPosRefs.Where(p => p.PlatzId == lagerpos.PlatzHandle).ToList().ForEach(p =>
                                                {
                                                    // Merge returns a combined storage position, which
                                                    // replaces lpos at each step.
                                                    lpos = lpos.Merge(p.ReservedLagerPos);
                                                });

                    // This overwrites the storage place quantity. Each place receives the total
                    // of its own references only.
                    lagerpos.MengeBasis = lpos.MengeBasis;
                }
           
                // The position's base quantity is rebuilt as the sum of its storage place
                // quantities. Example: place A with references of 5 and 3 gets 8, place B with one
                // reference of 2 gets 2, and the position gets 10.
                pos.MengeBasis = 0;
                foreach (LP.LagerPosition lagerposMenge in pos.Lagerplatz)
                {
                    pos.MengeBasis += lagerposMenge.MengeBasis;
                }
                // The quantity is refreshed first, because UpdateVorPosReferenzen reads pos.Menge
                // and pos.MengeBasis. Calculate runs last, after the process references are
                // adjusted.
                pos.RefreshMenge(false);

                UpdateVorPosReferenzen(pos);
                pos.Calculate();

                // Because of the early return above, at least one row is dirty here, so the
                // collection is marked manual whenever Execute gets this far.
                if (paletten.Any(p => p.Dirty))
                    palPosRefs.IstManuell = true;

                // Both collections are stored for BelegPositionToContainerPosition, which turns
                // them back into screen rows.
                pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;
                pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencenDeleted"] = palPosRefsDeleted;

                pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = palPosRefs.IstManuell.ToDBBoolean();
                // The empty flag is true when no active reference remains after the recalculation.
                pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = (!palPosRefs.Any()).ToDBBoolean();

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// After a save, clears the Dirty flag on every screen row of each pallet-relevant article
        /// position. The next Execute then returns early until a row changes again.
        /// </summary>
        public static void AfterSave(Mandant mandant, Beleg beleg)
        {
            try
            {
                // Only article positions are checked. Other position types never reach the article
                // lookup in Validate.
                foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel))
                {
                    if (!Validate(mandant, beleg, pos))
                        continue;

                    if (!pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenUI"))
                        continue;

                    // The rows are the same list objects stored on the position, so clearing their
                    // flags changes the stored state directly.
                    List<PalettenUI> paletten = pos.GARRITIXProperties.ObjectValues["BelnetorPositionPalettenUI"] as List<PalettenUI>;
                    paletten.ForEach(p => p.Dirty = false);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// After loading, rebuilds each pallet-relevant article position's reference list from the
        /// pallets stored for that position. It overwrites any earlier list but leaves the deleted
        /// collection and the screen rows as they were.
        /// </summary>
        public static void AfterLoad(Mandant mandant, Beleg beleg)
        {
            try
            {
                foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Artikel))
                {
                    if (!Validate(mandant, beleg, pos))
                        continue;

                    // The converted pallets are copied into a fresh collection before being
                    // stored.
                    PalettePosReferenceCollection palletten = new PalettePosReferenceCollection();
                    palletten.AddRange(GetPalettenBelegposition(mandant, beleg, pos));

                    pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palletten;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region Helper

        /// <summary>
        /// Collects the pallet stock for every storage place of the position. It returns an empty
        /// collection when the pallet manager's LagerWirkung is IgnorePalletten, and Prepare then
        /// keeps only the persisted references.
        /// </summary>
        private static PalettePosReferenceCollection GetPalettePosReferenceBestand(Mandant mandant, Beleg beleg, BelegPosition pos, Boolean mitPalettenFreigabe)
        {
            try
            {
                // The manager is fetched for the document, and its behavior configuration decides
                // whether stock is read at all.
                belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManager palMgr = BasicFunctions.GetPalettenManager(mandant, beleg);

                PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();

                if (palMgr.BehaviorConfig.LagerWirkung != PalettenEnum.PalLagerWirkung.IgnorePalletten)
                {
                    foreach (LP.LagerPosition lagerpos in pos.Lagerplatz)
                    {
                        // The two calls differ only in the release-status filter. Each passes the
                        // article, the variant, the place, and the place's charge and
                        // serial-number entries, with the standard sort order.
                        if(mitPalettenFreigabe)
                            palPosRefs.AddRange(belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalPosReferenceDataProvider.GetBestand(mandant, pos.Artikelnummer, pos.AuspraegungsHandle, lagerpos.PlatzHandle, 0, lagerpos.ChargenCollection, lagerpos.SeriennummernEintraege, abaEnumPal.PalettenPosRefSortEnum.Standard, abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_FREIGEGEBEN, 0));
                        else
                            palPosRefs.AddRange(belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalPosReferenceDataProvider.GetBestand(mandant, pos.Artikelnummer, pos.AuspraegungsHandle, lagerpos.PlatzHandle, 0, lagerpos.ChargenCollection, lagerpos.SeriennummernEintraege, abaEnumPal.PalettenPosRefSortEnum.Standard, abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_UNBEKANNT, 0));
                    }
                }

                return palPosRefs;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        

        /// <summary>
        /// Wraps the persisted references of the position in a new collection, which Prepare then
        /// extends with stock entries.
        /// </summary>
        private static PalettePosReferenceCollection GetPalettePosReferenceBelegposition(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();

                palPosRefs.AddRange(PalPosReferenceDataProvider.GetPalPosReferencen(mandant, pos));

                return palPosRefs;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Loads the pallets stored for the position and converts them into references sorted by
        /// storage place, article and charge.
        /// </summary>
        private static PalettePosReferenceCollection GetPalettenBelegposition(Mandant mandant, Beleg beleg, BelegPosition pos)
        {
            try
            {
                PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();

                PalettenCollection pallettenNeu = PalettenDataProvider.GetPaletten(mandant, pos);


                // The empty collection created above is replaced by the result of the conversion.
                palPosRefs = pallettenNeu.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.ByLagerPlatzAndArtikelAndCharge);

                return palPosRefs;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Keeps the process position references in line with the position quantity, and does
        /// nothing when there are none. With exactly one reference it takes the full quantity. With
        /// several, each reference level is capped so that its quantities add up to at most the
        /// position quantity.
        /// </summary>
        private static void UpdateVorPosReferenzen(BelegPosition pos)
        {
            if (pos.VorgangspositionsReferenzen.Count > 0)
            {
                // A single reference takes the position's Menge and MengeBasis as they are.
                if (!pos.HatMehrereVorgangspositionsReferenzen)
                {
                    foreach (BelegVorgangspositionsReferenz vor in pos.VorgangspositionsReferenzen)
                    {
                        vor.Menge = pos.Menge;
                        vor.MengeBasis = pos.MengeBasis;
                    }
                }
                    
                // One running total per reference level. Only Menge is capped; MengeBasis is left
                // as set.
                decimal setMenge = 0, setMengeEbene2 = 0, setMengeEbene3 = 0, setMengeEbene4 = 0, setMengeEbene5 = 0;
                foreach (BelegVorgangspositionsReferenz vor in pos.VorgangspositionsReferenzen)
                {
                    // The level is the first of ReferenzEbene2 to ReferenzEbene5 that is zero.
                    // ReferenzEbene2 of zero means the first level.
                    if (vor.ReferenzEbene2 == 0)
                    {
                            // Worked case: the position quantity is 10 and two first-level
                            // references hold 6 and 7. The first stays at 6, so the total is 6.
                            // For the second, 6 plus 7 is 13, which exceeds 10, so it is cut to 4
                            // and the total becomes 10. Any further first-level reference would be
                            // set to 0.
                            if ((setMenge + vor.Menge) > pos.Menge)
                                vor.Menge = pos.Menge - setMenge;

                        setMenge += vor.Menge;
                    }
                    else if (vor.ReferenzEbene3 == 0)
                    {
                        // Same cap for references whose first zero level is ReferenzEbene3.
                        if ((setMengeEbene2 + vor.Menge) > pos.Menge)
                            vor.Menge = pos.Menge - setMengeEbene2;

                        setMengeEbene2 += vor.Menge;
                    }
                    else if (vor.ReferenzEbene4 == 0)
                    {
                        // Same cap for references whose first zero level is ReferenzEbene4.
                        if ((setMengeEbene3 + vor.Menge) > pos.Menge)
                            vor.Menge = pos.Menge - setMengeEbene3;

                        setMengeEbene3 += vor.Menge;
                    }
                    else if (vor.ReferenzEbene5 == 0)
                    {
                        // Same cap for references whose first zero level is ReferenzEbene5.
                        if ((setMengeEbene4 + vor.Menge) > pos.Menge)
                            vor.Menge = pos.Menge - setMengeEbene4;

                        setMengeEbene4 += vor.Menge;
                    }
                    else if (vor.ReferenzEbene5 != 0)
                    {
                            // Reached only when ReferenzEbene2 to ReferenzEbene5 are all non-zero.
                            // These references share their own running total.
                            if ((setMengeEbene5 + vor.Menge) > pos.Menge)
                                vor.Menge = pos.Menge - setMengeEbene5;

                        setMengeEbene5 += vor.Menge;
                    }
                }
            }
        }

        #region Converts

        /// <summary>
        /// Turns references into screen rows, all marked with the given deleted flag. Each row
        /// carries the pallet's release status text and the place's Lagerkennung and
        /// Kurzbezeichnung. Rows with a Key already in the list are skipped.
        /// </summary>
        public static List<PalettenUI> PalPosRefsToPalettenUI(Mandant mandant, BelegPosition pos, PalettePosReferenceCollection palPosRefs, Boolean deleted)
        {
            List<PalettenUI> palettenUI = new List<PalettenUI>();

            foreach (PalettePosReference p in palPosRefs)
            {

                // The row quantity is the reserved base quantity, shown in the position's base
                // unit with its base decimal places. Bestand comes from MengeBasisBestand.
                PalettenUI paletteUI = new PalettenUI()
                {
                    Versandeinheit = p.Versandeinheit,
                    VersandeinheitFormatiert = p.Versandeinheit,
                    Belegjahr = p.BelegJahr,
                    StID = p.StId,
                    Artikelnummer = p.Artikelnummer,
                    AuspraegungId = p.AuspraegungId,
                    Menge = p.ReservedLagerPos.MengeBasis,
                    Mengeneinheit = pos.BasisMengeneinheit,
                    MengeNks = p.MengeCalculator.DezimalstellenBasis,
                    Bestand = p.MengeBasisBestand,
                    PlatzID = p.PlatzId,
                    Charge = p.Charge,
                    Deleted = deleted
                };

                // The pallet manager is fetched once per reference, for the position's parent
                // document.
                belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenManager palMgr = BasicFunctions.GetPalettenManager(mandant, pos.Parent);

                // The pallet is looked up by shipping unit and document year. It supplies the
                // release status and, for deleted rows, the former place.
                Palette pal = palMgr.GetPalette(p.Versandeinheit, p.BelegJahr);

                foreach (LP.SeriennummernEintrag sn in p.SerienNrEintraege)
                {
                    // Each serial number gets a trailing ';'. Example: S1 and S2 give "S1;S2;",
                    // which the splits in Execute and ContainerPositionToBelegPosition turn back
                    // into two entries.
                    paletteUI.Seriennummern += sn.Seriennummer + ";";
                }

                // The status is mapped to a German display text. Any status not listed leaves
                // FreigabeStatus unset.
                switch (pal.FreigabeStatus)
                {
                    case abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_UNBEKANNT:
                        paletteUI.FreigabeStatus = "Unbekannt";
                        break;
                    case abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_GESPERRT:
                        paletteUI.FreigabeStatus = "Gesperrt";
                        break;
                    case abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_UNBEPROBT:
                        paletteUI.FreigabeStatus = "Unbeprobt";
                        break;
                    case abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_FREIGEGEBEN:
                        paletteUI.FreigabeStatus = "Freigegeben";
                        break;
                    case abaEnum.abaFREIGABE_STATUS.abaFREIGABE_STATUS_SONDERFREIGABE:
                        paletteUI.FreigabeStatus = "Sonderfreigabe";
                        break;
                }


                // A deleted row shows the pallet's former place, LagerPlatzIdOld, instead of the
                // reference's place.
                if (deleted)
                    paletteUI.PlatzID = pal.LagerPlatzIdOld;



                // The place lookup runs only for a positive id. If no place is found, Lagerkennung
                // and Kurzbezeichnung stay unset.
                if (paletteUI.PlatzID > 0)
                {
                    LagerplaetzeItem lagerplatz =
                        mandant.MainDevice.Entities.Lagerplaetze.GetItem(paletteUI.PlatzID, mandant.Id);
                    if (lagerplatz != null)
                    {
                        paletteUI.Lagerkennung = lagerplatz.Lagerkennung;
                        paletteUI.Kurzbezeichnung = lagerplatz.Kurzbezeichnung;
                    }
                }

                // When two references produce the same Key, the first row wins.
                if (!palettenUI.Any(o => o.Key == paletteUI.Key))
                    palettenUI.Add(paletteUI);
            }

            return palettenUI;
        }    
    

        /// <summary>
        /// Copies the screen state of a position from its container into GARRITIXProperties. It
        /// writes the flags, stores the screen rows, and rebuilds the active references from
        /// non-deleted rows with a positive quantity. It then rebuilds the deleted collection from
        /// rows that are deleted or have zero stock.
        /// </summary>
        public static void ContainerPositionToBelegPosition(Mandant mandant, BelegPosition pos, DataContainer containerPos)
        {
            try
            {
                // Each field missing from the container gets a fixed default, written as the raw
                // short value shown. These defaults differ from flag to flag.
                if (containerPos.ContainsField("BelnetorPalettenInfoText"))
                    pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"] = containerPos.GetValue<String>("BelnetorPalettenInfoText");
                else
                    pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"] = String.Empty;

                if (containerPos.ContainsField("BelnetorPalettePosReferencenLeer"))
                    pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = containerPos.GetValue<Boolean>("BelnetorPalettePosReferencenLeer").ToDBBoolean();
                else
                    pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = (-1);

                if (containerPos.ContainsField("BelnetorPalettePosReferencenManuell"))
                    pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = containerPos.GetValue<Boolean>("BelnetorPalettePosReferencenManuell").ToDBBoolean();
                else
                    pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = (0);

                // This always writes the parameter, so Prepare's own default of true applies only
                // to positions this method has not filled.
                if (containerPos.ContainsField("BelnetorPositionPalettenMitFreigabe"))
                    pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"] = containerPos.GetValue<Boolean>("BelnetorPositionPalettenMitFreigabe").ToDBBoolean();
                else
                    pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"] = (0);

                if (containerPos.ContainsField("Canceled"))
                    pos.GARRITIXProperties.ShortValues["Canceled"] = containerPos.GetValue<Boolean>("Canceled").ToDBBoolean();
                else
                    pos.GARRITIXProperties.ShortValues["Canceled"] = (-1);

                if (containerPos.ContainsField("CanceledMessage"))
                    pos.GARRITIXProperties.StringValues["CanceledMessage"] = containerPos.GetValue<String>("CanceledMessage");
                else
                    pos.GARRITIXProperties.StringValues["CanceledMessage"] = String.Empty;

                // The Dirty property written here is what Execute updates and what
                // BelegPositionToContainerPosition sends back.
                if (containerPos.ContainsField("Dirty"))
                    pos.GARRITIXProperties.ShortValues["Dirty"] = containerPos.GetValue<Boolean>("Dirty").ToDBBoolean();
                else
                    pos.GARRITIXProperties.ShortValues["Dirty"] = (-1);


                // The converter returns null for an empty child set. That and a missing child both
                // become an empty list, so Execute always finds a list.
                List<PalettenUI> paletten = null;
                if (containerPos.ContainsChild("BelnetorPositionPalettenUI"))
                    paletten = PalettenUIDataContainerToPalettenUI(mandant, containerPos.GetChild<DataContainerSet>("BelnetorPositionPalettenUI"));

                if (paletten == null)
                    paletten = new List<PalettenUI>();

                pos.GARRITIXProperties.ObjectValues["BelnetorPositionPalettenUI"] = paletten;

                PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();
                // The new collection takes the manual flag just copied from the container.
                palPosRefs.IstManuell = pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"].ToBoolean();

                foreach (LP.LagerPosition lagerpos in pos.Lagerplatz)
                {
                    // Only non-deleted rows on one of the position's storage places are
                    // considered. Rows on other places produce no reference.
                    foreach (PalettenUI palette in paletten.Where(p => p.PlatzID == lagerpos.PlatzHandle && !p.Deleted))
                    {
                        PalettePosReference palPosRef = new PalettePosReference(palette.Versandeinheit, palette.Belegjahr, palette.StID, palette.Artikelnummer, palette.AuspraegungId, palette.Charge);

                        // Rows with zero quantity produce no active reference.
                        if (palette.Menge > 0)
                        {
                            palPosRef.PlatzId = palette.PlatzID;
                            // Unlike Execute, the stock value here is the row's Bestand, not its
                            // quantity.
                            palPosRef.MengeBasisBestand = palette.Bestand;

                            palPosRef.ReservedLagerPos.MengeBasis = palette.Menge;
                            palPosRef.ReservedLagerPos.Menge = palette.Menge;

                            // A charge becomes a single charge entry for the full row quantity,
                            // shared with the reserved storage position.
                            if (!String.IsNullOrWhiteSpace(palette.Charge))
                            {
                                palPosRef.Chargen = new LP.ChargenEintragCollection();

                                palPosRef.Chargen.Add(new LP.ChargenEintrag
                                                      {
                                                          Charge = palette.Charge,
                                                          Menge = palette.Menge,
                                                          PlatzId = palette.PlatzID
                                                      });

                                palPosRef.ReservedLagerPos.ChargenCollection = palPosRef.Chargen;
                            }

                            // The serial-number string is split on ';' with empty pieces dropped,
                            // and each number is marked as assigned.
                            if (!String.IsNullOrWhiteSpace(palette.Seriennummern))
                            {
                                palPosRef.SerienNrEintraege = new LP.SeriennummernEintragCollection();

                                List<String> sn = palette.Seriennummern.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).ToList();
                                foreach (String s in sn)
                                    palPosRef.SerienNrEintraege.Add(new LP.SeriennummernEintrag { Seriennummer = s, IstZugeordnet = true });

                                palPosRef.ReservedLagerPos.SeriennummernEintraege = palPosRef.SerienNrEintraege;
                            }

                            palPosRefs.Add(palPosRef);
                        }
                    }
                }

                // RenewPalPosReferencen is called with the position and the manual flag before the
                // rebuilt collection is stored.
                PalPosReferenceDataProvider.RenewPalPosReferencen(mandant, pos, palPosRefs.IstManuell);

                // This replaces any reference list stored earlier by Prepare or AfterLoad.
                pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] = palPosRefs;

                PalettePosReferenceCollection palPosRefsDeleted = new PalettePosReferenceCollection();
                // The deleted collection gets the same manual flag as the active one.
                palPosRefsDeleted.IstManuell = pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"].ToBoolean();

                // Each deleted or zero-stock pallet is added once, independent of the storage
                // places of the line.
                {
                    // A row that is not deleted but has zero stock and a positive quantity appears
                    // in both the active and the deleted collection.
                    foreach (PalettenUI palette in paletten.Where(p => p.Deleted || p.Bestand == 0))
                    {
                        PalettePosReference palPosRef = new PalettePosReference(palette.Versandeinheit, palette.Belegjahr, palette.StID, palette.Artikelnummer, palette.AuspraegungId, palette.Charge);

                        // Only place, stock and quantities are set here; charge and serial entries
                        // are not attached.
                        palPosRef.PlatzId = palette.PlatzID;
                        palPosRef.MengeBasisBestand = palette.Bestand;

                        palPosRef.ReservedLagerPos.MengeBasis = palette.Menge;
                        palPosRef.ReservedLagerPos.Menge = palette.Menge;

                        palPosRefsDeleted.Add(palPosRef);
                    }
                }

                pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencenDeleted"] = palPosRefsDeleted;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reads the screen rows from a container set and skips rows whose Key is already in the
        /// list. It returns null, not an empty list, when the set has no items.
        /// </summary>
        private static List<PalettenUI> PalettenUIDataContainerToPalettenUI(Mandant mandant, DataContainerSet dtoPaletten)
        {
            try
            {

                List<PalettenUI> palettenUI = null;
                if (dtoPaletten.Count > 0)
                {
                    palettenUI = new List<PalettenUI>();
                    foreach (DataContainer item in dtoPaletten)
                    {
                        PalettenUI paletteUI = new PalettenUI();
                        paletteUI.Versandeinheit = item.GetValue<String>("Versandeinheit");
                        paletteUI.VersandeinheitFormatiert = item.GetValue<String>("VersandeinheitFormatiert");
                        // The year and decimal places are stored as Int32 in the container and
                        // narrowed back to Int16, matching the widening in
                        // PalettenUIToPalettenUIDataContainer.
                        paletteUI.Belegjahr = (Int16)item.GetValue<Int32>("Belegjahr");
                        paletteUI.StID = item.GetValue<Int32>("StID");
                        paletteUI.Lagerkennung = item.GetValue<String>("Lagerkennung");
                        paletteUI.PlatzID = item.GetValue<Int32>("PlatzID");
                        paletteUI.Kurzbezeichnung = item.GetValue<String>("Kurzbezeichnung");
                        paletteUI.Bestand = item.GetValue<Decimal>("Bestand");
                        paletteUI.Menge = item.GetValue<Decimal>("Menge");
                        paletteUI.Mengeneinheit = item.GetValue<String>("Mengeneinheit");
                        paletteUI.MengeNks = (Int16)item.GetValue<Int32>("MengeNks");
                        paletteUI.GUID = item.GetValue<String>("GUID");
                        paletteUI.Dirty = item.GetValue<Boolean>("Dirty");
                        paletteUI.Deleted = item.GetValue<Boolean>("Deleted");
                        paletteUI.Artikelnummer = item.GetValue<String>("Artikelnummer");
                        paletteUI.AuspraegungId = item.GetValue<Int32>("AuspraegungId");
                        paletteUI.Charge = item.GetValue<String>("Charge");
                        paletteUI.Seriennummern = item.GetValue<String>("Seriennummern");
                        paletteUI.FreigabeStatus = item.GetValue<String>("FreigabeStatus");


                        // The container's Key field is not read back, so de-duplication uses the
                        // Key of the rebuilt row. The first row per Key wins.
                        if (!palettenUI.Any(p => p.Key == paletteUI.Key))
                            palettenUI.Add(paletteUI);
                    }
                }

                return palettenUI;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Builds the screen view of a position. It turns the stored active and deleted references
        /// into rows and sets the empty flag, manual flag and info text on the position. It then
        /// copies those and the other flags into the container.
        /// </summary>
        public static void BelegPositionToContainerPosition(Mandant mandant, BelegPosition pos, DataContainer containerPos)
        {
            try
            {
                PalettePosReferenceCollection palPosRefs = new PalettePosReferenceCollection();
                // Without a stored list an empty collection is used. The stored object is taken
                // with an as-cast.
                if (pos.GARRITIXProperties.ExistParameter("belnetorPalettePositionReferencen"))
                    palPosRefs = pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencen"] as PalettePosReferenceCollection;

                // Active rows are built first, so they take precedence over deleted rows with the
                // same Key.
                List<PalettenUI> paletten = PalPosRefsToPalettenUI(mandant, pos, palPosRefs, false);

                PalettePosReferenceCollection palPosRefsDeleted = new PalettePosReferenceCollection();
                if (pos.GARRITIXProperties.ExistParameter("belnetorPalettePositionReferencenDeleted"))
                    palPosRefsDeleted = pos.GARRITIXProperties.ObjectValues["belnetorPalettePositionReferencenDeleted"] as PalettePosReferenceCollection;

              
                // A deleted row is appended only if no active row has the same Key.
                PalPosRefsToPalettenUI(mandant, pos, palPosRefsDeleted, true).ForEach(paletteUIDeleted =>
                {
                    if (!paletten.Any(p => p.Key == paletteUIDeleted.Key))
                        paletten.Add(paletteUIDeleted);
                });


                //adding new palletten to view
                containerPos.SetChild("BelnetorPositionPalettenUI", PalettenUIToPalettenUIDataContainer(mandant, paletten));

                // Empty and the count of shipping units only consider undeleted entries with a
                // positive quantity; deleted or zero entries are still sent to the screen.
                pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"] = (!paletten.Where(p => p.Menge > 0 && !p.Deleted).Any()).ToDBBoolean();
                // The manual flag shown comes from the active reference collection.
                pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"] = palPosRefs.IstManuell.ToDBBoolean();
                // Example: three rows, one deleted and one with quantity 0, give "Anzahl VE: 1",
                // and the empty flag is false.
                pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"] = String.Format("Anzahl VE: {0}", paletten.Where(p => p.Menge > 0 && !p.Deleted).Count());

                // The flags are then copied to the container, each with its own default when the
                // property is missing.
                if (pos.GARRITIXProperties.ExistParameter("BelnetorPalettenInfoText"))
                    containerPos.Fill("BelnetorPalettenInfoText", pos.GARRITIXProperties.StringValues["BelnetorPalettenInfoText"]);
                else
                    containerPos.Fill("BelnetorPalettenInfoText", String.Empty);

                if (pos.GARRITIXProperties.ExistParameter("BelnetorPalettePosReferencenLeer"))
                    containerPos.Fill("BelnetorPalettePosReferencenLeer", Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenLeer"]));
                else
                    containerPos.Fill("BelnetorPalettePosReferencenLeer", (-1));

                if (pos.GARRITIXProperties.ExistParameter("BelnetorPalettePosReferencenManuell"))
                    containerPos.Fill("BelnetorPalettePosReferencenManuell", Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPalettePosReferencenManuell"]));
                else
                    containerPos.Fill("BelnetorPalettePosReferencenManuell", (0));

                if (pos.GARRITIXProperties.ExistParameter("BelnetorPositionPalettenMitFreigabe"))
                    containerPos.Fill("BelnetorPositionPalettenMitFreigabe", Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["BelnetorPositionPalettenMitFreigabe"]));
                else
                    containerPos.Fill("BelnetorPositionPalettenMitFreigabe", Conversion.ToBoolean(false));

                if (pos.GARRITIXProperties.ExistParameter("Canceled"))
                    containerPos.Fill("Canceled", Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["Canceled"]));
                else
                    containerPos.Fill("Canceled", Conversion.ToBoolean(false));

                if (pos.GARRITIXProperties.ExistParameter("CanceledMessage"))
                    containerPos.Fill("CanceledMessage", pos.GARRITIXProperties.StringValues["CanceledMessage"]);
                else
                    containerPos.Fill("CanceledMessage", String.Empty);

                if (pos.GARRITIXProperties.ExistParameter("Dirty"))
                    containerPos.Fill("Dirty", Conversion.ToBoolean(pos.GARRITIXProperties.ShortValues["Dirty"]));
                else
                    containerPos.Fill("Dirty", Conversion.ToBoolean(false));


            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Turns the screen rows into a container set, one container per row, returning an empty
        /// set for a null list.
        /// </summary>
        private static DataContainerSet PalettenUIToPalettenUIDataContainer(Mandant mandant, List<PalettenUI> paletten)
        {
            try
            {
                DataContainerSet dtoPaletten = new DataContainerSet();

                if (paletten == null)
                    return dtoPaletten;

                foreach (PalettenUI p in paletten)
                {
                    // Each container also gets a version stamp built from the current local time
                    // as text, and a key value taken from the row's Key, both Base64-encoded. It
                    // also gets a new random UUID, so the UUID differs on every conversion.
                    DataContainer dtoPalette = new DataContainer();
                    dtoPalette.Fill("Versandeinheit", p.Versandeinheit);
                    dtoPalette.Fill("VersandeinheitFormatiert", p.VersandeinheitFormatiert);
                    dtoPalette.Fill("Belegjahr", p.Belegjahr.ToInt32());
                    dtoPalette.Fill("StID", p.StID);
                    dtoPalette.Fill("Lagerkennung", p.Lagerkennung);
                    dtoPalette.Fill("PlatzID", p.PlatzID);
                    dtoPalette.Fill("Kurzbezeichnung", p.Kurzbezeichnung);
                    dtoPalette.Fill("Bestand", p.Bestand);
                    dtoPalette.Fill("Menge", p.Menge);
                    dtoPalette.Fill("Mengeneinheit", p.Mengeneinheit);
                    dtoPalette.Fill("MengeNks", p.MengeNks.ToInt32());
                    dtoPalette.Fill("GUID", p.GUID);
                    dtoPalette.Fill("Key", p.Key);
                    dtoPalette.Fill("Dirty", p.Dirty);
                    dtoPalette.Fill("Deleted", p.Deleted);
                    dtoPalette.Fill("Artikelnummer", p.Artikelnummer);
                    dtoPalette.Fill("AuspraegungId", p.AuspraegungId);
                    dtoPalette.Fill("Charge", p.Charge);
                    dtoPalette.Fill("Seriennummern", p.Seriennummern);
                    dtoPalette.Fill("FreigabeStatus", p.FreigabeStatus);


                    // Set Stamp
                    dtoPalette.VersionStamp = DateTime.Now.ToString().Base64Encode();
                    // Set Key
                    dtoPalette.KeyValue = p.Key.Base64Encode();

                    // random UUID
                    dtoPalette.UuidValue = Guid.NewGuid().ToString();

                    // A container is added unless the set already reports that it contains it.
                    if (!dtoPaletten.Contains(dtoPalette))
                        dtoPaletten.Add(dtoPalette);
                }

                return dtoPaletten;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #endregion
    }
}
