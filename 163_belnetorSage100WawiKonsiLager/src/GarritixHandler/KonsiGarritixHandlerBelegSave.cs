/*
 * Turns the article lines of a document into consignment stock relocation bookings and saves them
 * when the document is saved. Preparing clears the shared booking collections, resolves one
 * consignment source place and one target place for the whole document, and picks the document
 * that supplies the lines (the current one or a reference document). It then walks lines and
 * bill-of-material components down to each stock position, builds one booking per position and
 * collects it both in Lagerbuchungen and in LagerbuchungenByPosDictionary. Executing reads only
 * what Preparing collected: it saves all bookings in one call, escalates errors and stores each
 * booking handle against its line key.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using belnetor.Sage100.Wawi.KonsiLager.Helper;
using belnetor.Sage100.Wawi.KonsiLager.Properties;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using BelegData = belnetor.Sage100.Wawi.KonsiLager.Data.BelegData;

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    /// <summary>
    ///     BuildEngineExtensions-Handler zur Buchung von Konsilagerbuchungen (Abbuchungen vom
    ///     Kundenlager im Verkauf und Kundenabbuchung im LS-Stornoprozess).
    /// </summary>
    public class KonsiGarritixHandlerBelegSave : KonsiGarritixHandlerBase
    {
        public KonsiGarritixHandlerBelegSave()
        {
            // Runs once per constructed handler, so the trace shows how often the engine creates a
            // new instance.
            TraceLog.Logger.Information("KonsiLager: Neue BuildEngine-Instanz ('" + GetType().Name + "')");
        }

        /// <summary>
        /// Consignment place resolved in PrePreparing with the flag true. It is the source place
        /// for outgoing movements, and the first fallback when a relocation leaves a place at 0.
        /// </summary>
        protected int KonsiPlatzIdQuelle { get; private set; }
        /// <summary>
        /// Consignment place resolved in PrePreparing with the flag false. It is the target for
        /// incoming movements and the consignment side of most relocation directions.
        /// </summary>
        protected int KonsiPlatzIdZiel { get; private set; }

        /// <summary>
        /// PrePreparing must run first: it clears the collections and sets the two consignment
        /// places that PreparingSaveBeleg and SetKonsiLagerplaetze read.
        /// </summary>
        protected override void Preparing()
        {
            PrePreparing();

            PreparingSaveBeleg();
        }


        protected override void Prepared()
        {
        }

        /// <summary>
        /// Saves whatever Preparing collected; if Preparing collected nothing, this does nothing.
        /// </summary>
        protected override void Executing()
        {
            ExecutingSaveBeleg();
        }

        protected override void Executed()
        {
        }

        /// <summary>
        /// PrepareLagerbuchung calls this for every booking it builds. Leaving it empty means the
        /// bookings of this handler get no pallet reference data.
        /// </summary>
        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck,
            LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
            /* not needed here: Lagerbuchungen im Verkauf auf Basis von Konsilager kommen vom LS */
        }

        /// <summary>
        /// Gemeinsame Daten initialisieren
        /// - Liste Lagerbuchungen initialisieren
        /// - Bestimmung des Konsi-Lagerplatzes mit Steuerung für LS-Storno, VK-Release, ManuelleKonsibuchung
        /// </summary>
        protected void PrePreparing()
        {
            try
            {
                // The bag flag is set before the early return below, so silent mode is marked even
                // when no movement type is configured.
                if (Silent)
                {
                    Beleg.Bag.ShortValues["belnetorSilentMode"] = -1;
                }

                // All four collections are cleared before the empty-movement-type check. An
                // unconfigured document therefore leaves Lagerbuchungen empty, and
                // ExecutingSaveBeleg returns at once instead of saving bookings from an earlier
                // run.
                Lagerbuchungen.Clear();
                LagerbuchungenIdByPosDictionary.Clear();
                LagerbuchungenIdListOld.Clear();
                LagerbuchungenByPosDictionary.Clear();

                // Without a movement type there is nothing to book, so the consignment place
                // lookup is skipped.
                if (string.IsNullOrWhiteSpace(Lagerbewegungsart))
                {
                    return;
                }

                // Ziel-/Herkunfts-Lagerplatz wird einheitlich für alle Positionen bestimmt
                KonsiPlatzIdQuelle = KonsiLagerFunctions.GetKonsiLagerplatzId(Mandant, Beleg, true);
                KonsiPlatzIdZiel   = KonsiLagerFunctions.GetKonsiLagerplatzId(Mandant, Beleg, false);
            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown with "throw;", which keeps the
                // original stack trace for the caller.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        ///     für Beleg: Filtern der dafür relevanten Positionen
        ///     für Referenzbeleg (AB-LS, RE-LS, LS-LG): wenn Buchungsgrundlage = Periode 1 -> Referenzbeleg, bei 2 -> Konsibeleg vom Referenzbeleg
        /// </summary>
        private void PreparingSaveBeleg()
        {
            try
            {
                // Chooses the document whose lines supply quantities and places. Bookings are
                // still keyed by handles of the current document, matched below.
                Beleg referenzBeleg = null;
                // The reference document is used only when the basis setting is not Konsibeleg and
                // the document actually has a reference (handle > 0). Otherwise the current
                // document is used directly.
                if (Buchungsgrundlage != KonsiLagerKonstanten.ModesBelegGrundlageLagerbuchungKonsi.Konsibeleg &&
                    Beleg.HandleReferenzbeleg > 0)
                {
                    if (Buchungsgrundlage == KonsiLagerKonstanten.ModesBelegGrundlageLagerbuchungKonsi.Referenzbeleg)
                    {
                        // direkt-ref-beleg (AB-LG, AB-RE, RE-LG)
                        var provider = new AbfBelegDataProvider();
                        // Loads the reference document with the current document's Erfassungsart
                        // and the stored reference handle.
                        referenzBeleg = provider.GetBeleg(Mandant, Beleg.Erfassungsart, Beleg.HandleReferenzbeleg, true);
                    }
                    else if (Buchungsgrundlage == KonsiLagerKonstanten.ModesBelegGrundlageLagerbuchungKonsi.KonsibelegVomReferenzbeleg)
                    {
                        // indirekt-ref-beleg (AB-RE, AB-LS): Konsibeleg ermitteln
                        referenzBeleg = BelegData.GetKonsibelegFromReferenzbeleg(Mandant, Beleg);
                    }

                    // If no reference or consignment document can be found, the current document
                    // is used, so a missing reference never stops the booking.
                    if (referenzBeleg == null)
                        referenzBeleg = Beleg;
                    // The reference document is only used if reading its address settings yields a
                    // movement type; otherwise the code falls back to the current document. The
                    // read for Beleg runs last, so the settings left in place are the ones read
                    // for the current document.
                    if (referenzBeleg != Beleg)
                    {
                        ReadKonsiLagerFromAdresse(referenzBeleg);
                        if (string.IsNullOrWhiteSpace(Lagerbewegungsart))
                            referenzBeleg = Beleg; // kein leerer Fall gewünscht bei Referenzbeleg (sondern wie Konsibeleg), auch wenn Anwender so gesteuert hat
                        ReadKonsiLagerFromAdresse(Beleg);
                    }
                }
                else
                    referenzBeleg = Beleg;

                // Only article lines with a non-zero quantity are considered; text lines and
                // zero-quantity lines produce no booking.
                var pos = referenzBeleg.Positionen
                    .Where(p => p.Positionstyp == Positionstyp.Artikel && p.Menge != 0).ToList();
                foreach (var position in pos)
                {
                    // When lines come from a reference document, the matching line of the current
                    // document is found by VorgangspositionsHandleNew. The booking key then uses
                    // the current line's HandleNew, while quantities and places still come from
                    // the reference line.
                    BelegPosition posRef = null;
                    if (referenzBeleg != Beleg)
                        posRef = Beleg.Positionen.FirstOrDefault(p =>
                            p.VorgangspositionsHandleNew == position.VorgangspositionsHandleNew);
                    // No match (or no reference document) means the source line's own handle
                    // becomes the key.
                    if (posRef == null)
                        posRef = position;

                    // Only the top-level components are handled here; deeper bill-of-material
                    // levels are reached by recursion in PreparePositionLagerbuchungen.
                    if (position.Stuecklistentyp == Stuecklistentyp.Stueckliste)
                    {
                        foreach (var stueckSub in position.Stueckliste)
                        {
                            // Components are matched within the matched line by
                            // VorgangspositionStuecklisteHandleNeu. Without a match the source
                            // component's own handle is used as the key.
                            BelegStueckliste stueckRef = null;
                            if (referenzBeleg != Beleg)
                                stueckRef = posRef.Stueckliste.FirstOrDefault(p =>
                                    p.VorgangspositionStuecklisteHandleNeu == stueckSub
                                        .VorgangspositionStuecklisteHandleNeu);
                            if (stueckRef == null)
                                stueckRef = stueckSub;

                            // The component of the source document supplies the data, and the
                            // handles of the current document supply the key.
                            PreparePositionLagerbuchungen(position, stueckSub, posRef.HandleNew,
                                stueckRef.HandleNew); //posRef genutzt
                        }
                    }
                    else
                        PreparePositionLagerbuchungen(position, null, posRef.HandleNew);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        ///     Buchung: in den Speicher
        /// </summary>
        private void ExecutingSaveBeleg()
        {
            try
            {
                // Nothing prepared: no stock job is created and nothing is saved.
                if (!Lagerbuchungen.Any())
                    return;

                // An existing LagerJob is reused, so bookings of several handlers can share one
                // job; a new one is created and stored only when none is set yet.
                if (LagerJob == null) // LagerJobnummer ggf. von anderen PrepareHook (z.B. Mehrwegkasten) vergeben
                {
                    LagerJob = GetLagerJob(Mandant, Beleg);
                    SaveLagerJob(LagerJob);
                }

                // Collects errors and warnings reported by SaveLagerbuchungen; it is evaluated
                // after the save.
                var info = new ApplicationStateInfo();
                // generische Methode LagerbuchungProvider.SaveLagerbuchungen anstelle von Mandant.Lagerbuchungsverwaltung.SaveLagerbuchung -> neue Helper-Methode
                LagerbuchungProvider.SaveLagerbuchungen(Mandant, Lagerbuchungen, LagerJob, !Silent, info, out var debi,
                    out var kred);

                // Invoices only. This runs after the save, and SaveLagerbuchungMEKFix only touches
                // bookings with a positive BestandsHandle.
                if (Beleg.Erfassungsart == Erfassungsart.Rechnung)
                    SaveLagerbuchungMEKFix(Lagerbuchungen, Mandant);

                // Errors are raised as OfficeLineException 25020 with the combined summary after
                // the save call has run. Warnings are only logged and the save continues.
                if (info.Any())
                {
                    var summary = "Konsi-Lagerbuchungen: " + info.GetDescriptionSummary();
                    if (info.Errors.Any())
                    {
                        TraceLog.Logger.Error(summary);
                        throw new OfficeLineException(25020, summary);
                    }

                    if (info.Warnings.Any())
                        TraceLog.Logger.Warning(summary);
                }

                // Tupel ID
                foreach (var buchung in LagerbuchungenByPosDictionary.Keys)
                {
                    // Each key is decoded back into line id, component id and place id. Every
                    // booking handle under that key is then upserted into the consignment table.
                    // Keys that fail to decode are skipped without an error.
                    var buchungen = LagerbuchungenByPosDictionary[buchung];
                    buchungen.ForEach(delegate(LagerplatzBuchungContainer lbuch)
                    {
                        // A missing place id is stored as 0.
                        if (GetPosStueckIdFromKey(buchung, out var belPosId, out var belPosStId, out var lagPlatzId))
                            KonsiLagerData.UpsertKonsiLagerplatzBuchung(Mandant, belPosId, lagPlatzId ?? 0,
                                Beleg.Erfassungsart,
                                belPosStId, lbuch.BuchungsHandle);
                    });
                }
            }
            catch (Exception ex)
            {
                // The exception is logged first, so it is traced even when the handler cannot
                // cancel the save.
                TraceLog.LogException(ex);
                // Where the GARRITIX supports it, the save is cancelled as well as the exception being
                // passed on, so the document is not stored without its stock bookings.
                if (GarritixSupportsCancel)
                    Cancel = true;
                throw;
            }
        }

        /// <summary>
        /// Rekursiv durch Stuecklisten bis zu eigentlicher Ausgangsposition 
        /// </summary>
        /// <param name="position"></param>
        /// <param name="stueck"></param>
        /// <param name="belPosIdReferenz"></param>
        private void PreparePositionLagerbuchungen(BelegPosition position, BelegStueckliste stueck,
            int belPosIdReferenz, int? belPosStIdReferenz = null)
        {
            // Descends through nested bills of material until it reaches leaf components. Every
            // leaf keeps the reference ids of the top-level component. Example: top-level
            // component A contains sub-list B with leaves C and D. C and D are both booked under
            // A's line and component ids, so their bookings share one key per place.
            if (stueck != null)
            {
                if (stueck.Stuecklistentyp == Stuecklistentyp.Stueckliste)
                {
                    foreach (var subStueck in stueck.Stuecklisten)
                    {
                        PreparePositionLagerbuchungen(position, subStueck, belPosIdReferenz, belPosStIdReferenz);
                    }
                }
                else
                {
                    // Leaves with zero base quantity or without stock keeping are skipped here,
                    // before any place handling.
                    if (stueck.MengeBasis != 0 && stueck.HatLagerfuehrung)
                        PrepareLagerbuchungen(position, stueck, null, belPosIdReferenz, belPosStIdReferenz);
                }
            }
            else
            {
                // A line without a bill of material is booked directly; the component reference
                // stays null and is keyed as 0.
                if (position.MengeBasis != 0 && position.HatLagerfuehrung)
                    PrepareLagerbuchungen(position, null, null, belPosIdReferenz);
            }
        }

        /// <summary>
        /// Works in two modes. Without a lagerPosition it spreads the line or component across its
        /// stock positions and calls itself once per position. With a lagerPosition it resolves the
        /// source and target places and builds exactly one booking.
        /// </summary>
        private void PrepareLagerbuchungen(BelegPosition pos, BelegStueckliste stueck, LagerPosition lagerPosition,
            int belPosIdReferenz, int? belPosStIdReferenz = null)
        {
            if (pos == null)
                throw new ArgumentNullException(nameof(pos));

            Lagerplatz losLp;
            Lagerplatz zielLp;
            try
            {
                if (stueck != null)
                {
                    // Same guard as in the caller, so direct calls also skip lines without
                    // quantity or stock keeping.
                    if (stueck.MengeBasis == 0 || !stueck.HatLagerfuehrung)
                        return; // Stuecklisten, Phantome, Texte
                }
                else
                {
                    if (pos.MengeBasis == 0 || !pos.HatLagerfuehrung)
                        return; // Stuecklisten, Phantome, Texte
                }


                // Lagerpositionen oder generell
                if (lagerPosition == null)
                {
                    if (stueck != null)
                    {
                        // A missing place collection is replaced by an empty one. The loop below
                        // then has nothing to iterate and no booking is created.
                        if (stueck.Lagerplatz == null)
                            stueck.Lagerplatz = new LagerPositionCollection();

                        // Pos2448: Testcase eine Stueckliste aber unterschiedliche Lagerplaetze, deswegen so
                        if (stueck.Lagerplatz.Sum(l => l.MengeBasis) != stueck.MengeBasis &&
                            stueck.Lagerplatz.Count() == 1)
                        {
                            // With exactly one place whose quantity differs from the component's
                            // base quantity, that place takes the full quantity. Example:
                            // component 10, single place 8, so the place becomes 10. Two places
                            // totalling 8 are left unchanged. This changes the document's own
                            // place data.
                            stueck.Lagerplatz[0].MengeBasis = stueck.MengeBasis;
                            stueck.Lagerplatz[0].Menge = stueck.MengeBasis;
                        }

                        // abstraktes Grundelement LP erhält keine Bestandsbuchung (LP ist BelnetorLP oder nur Hilfsstruktur)
                        foreach (var lp in stueck.Lagerplatz)
                        {
                            // The types are compared exactly, so derived place types, including
                            // subclasses of LagerPosition, get no booking.
                            if (lp.GetType() != typeof(LagerPosition) &&
                                lp.GetType() != typeof(LagerPositionWithArtikel))
                                continue;
                            PrepareLagerbuchungen(pos, stueck, lp, belPosIdReferenz, belPosStIdReferenz);
                        }
                    }
                    else
                    {
                        if (pos.Lagerplatz == null)
                            pos.Lagerplatz = new LagerPositionCollection();

                        // wie in HandleWithLagerbuchungenNew dient diese Klammer nur der Aufhebung des Else bei unterschiedlichen LP ohne Stueckliste
                        if (pos.Lagerplatz.Sum(l => l.MengeBasis) != pos.MengeBasis && pos.Lagerplatz.Count() == 1)
                        {
                            // For a plain line the place gets MengeBasis and Menge from the line
                            // separately, unlike the component branch, which uses MengeBasis for
                            // both.
                            pos.Lagerplatz[0].MengeBasis = pos.MengeBasis;
                            pos.Lagerplatz[0].Menge = pos.Menge;
                        }

                        // abstraktes Grundelement LP erhält keine Bestandsbuchung (LP ist BelnetorLP oder nur Hilfsstruktur)
                        foreach (var lp in pos.Lagerplatz)
                        {
                            if (lp.GetType() != typeof(LagerPosition) &&
                                lp.GetType() != typeof(LagerPositionWithArtikel))
                                continue;
                            PrepareLagerbuchungen(pos, null, lp, belPosIdReferenz, null);
                        }
                    }

                    // After spreading across places this call is done; the bookings were added by
                    // the recursive calls.
                    return;
                }


                // Fresh place objects are created per stock position with the document date;
                // SetKonsiLagerplaetze fills their handles and short names.
                losLp = new Lagerplatz(Mandant, Beleg.Belegdatum);
                zielLp = new Lagerplatz(Mandant, Beleg.Belegdatum);
                // False is returned only for relocations (effect 0) whose source and target
                // resolve to the same place.
                if (!SetKonsiLagerplaetze(pos, stueck, lagerPosition, losLp, zielLp))
                {
                    TraceLog.Logger.Information(string.Format(
                        "Pos.{0}: für PlatzID '{1}' ist keine Konsi-Lagerumbuchung erforderlich.",
                        pos.Positionsnummer, lagerPosition.PlatzHandle));
                    return;
                }

                // Covers incoming and outgoing movements, for which SetKonsiLagerplaetze always
                // returns true. A place handle of 0 on either side does not count as equal.
                if (losLp.PlatzHandle > 0 && zielLp.PlatzHandle > 0 && losLp.PlatzHandle == zielLp.PlatzHandle)
                {
                    TraceLog.Logger.Information(string.Format(
                        "Pos.{0}: für PlatzID '{1}' ist keine Konsi-Lagerumbuchung erforderlich. (Herkunfts-LP = Ziel-LP)",
                        pos.Positionsnummer, lagerPosition.PlatzHandle));
                    return;
                }


                if (stueck != null)
                {
                    if (stueck.Lagerplatz == null)
                        stueck.Lagerplatz = new LagerPositionCollection();
                    var buchung = PrepareLagerbuchung(pos, stueck, lagerPosition, losLp, zielLp);

                    if (buchung != null)
                    {
                        // The booking goes into the flat list for the save and into the keyed map
                        // for the handle upsert. The key uses the original stock position's place,
                        // not the resolved source or target.
                        Lagerbuchungen.Add(buchung);
                        InsertPositionLagerbuchungen(lagerPosition.PlatzHandle, new List<LagerplatzBuchungContainer> { buchung }, belPosIdReferenz, belPosStIdReferenz);
                    }
                }
                else // LP-Bezug aus Position
                {
                    if (pos.Lagerplatz == null)
                        pos.Lagerplatz = new LagerPositionCollection();
                    var buchung = PrepareLagerbuchung(pos, null, lagerPosition, losLp, zielLp);

                    if (buchung != null)
                    {
                        Lagerbuchungen.Add(buchung);
                        InsertPositionLagerbuchungen(lagerPosition.PlatzHandle, new List<LagerplatzBuchungContainer> { buchung }, belPosIdReferenz, null);
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Analog zu HandleWithLagerbuchungenNew
        /// </summary>
        /// <param name="pos"></param>
        /// <param name="stueck"></param>
        /// <param name="lagerPosition"></param>
        /// <param name="herkunftsLagerplatz"></param>
        /// <param name="zielLagerplatz"></param>
        /// <returns></returns>
        private LagerplatzBuchungContainer PrepareLagerbuchung(BelegPosition pos, BelegStueckliste stueck,
            LagerPosition lagerPosition,
            Lagerplatz herkunftsLagerplatz, Lagerplatz zielLagerplatz)
        {
            // Both the line and the stock position are required; the component is optional and,
            // when given, supplies the article data.
            if (pos == null) throw new ArgumentNullException(nameof(pos));
            if (lagerPosition == null) throw new ArgumentNullException(nameof(lagerPosition));
            ArtikelItem artikel;
            ArtikelVariantItem variante;
            bool noBatchProcessing;
            bool noSerialProcessing;
            try
            {
                // For a component the article is loaded through the main device's open connection
                // and transaction. The variant is found by matching AuspraegungID with the
                // component's AuspraegungsHandle.
                if (stueck != null)
                {
                    noBatchProcessing = !stueck.HatChargenPflicht;
                    noSerialProcessing = !stueck.HatSeriennummernPflicht;
                    artikel = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                        Mandant.Id, stueck.Artikelnummer, true);
                    variante = artikel.Varianten.FirstOrDefault(v => v.AuspraegungID == stueck.AuspraegungsHandle);
                }
                else
                {
                    noBatchProcessing = !pos.HatChargenPflicht;
                    noSerialProcessing = !pos.HatSeriennummernPflicht;
                    artikel = pos.ArtikelItem(Mandant);
                    variante = pos.ArtikelVariant(Mandant);
                }

                // The quantity comes from the stock position, with batch and serial handling
                // turned off when the article does not require them.
                var menge = lagerPosition.ToMengePositionItem(noBatchProcessing, noSerialProcessing);
                // The quantity's place is forced to the resolved source place, so the booking
                // leaves from the consignment-resolved place and not from the document's place.
                if (menge.LagerPlatzId != herkunftsLagerplatz.PlatzHandle)
                    menge.LagerPlatzId = herkunftsLagerplatz.PlatzHandle;

                // The target handle passed here may still be corrected below if the provider sets
                // a different one.
                var buchung = LagerbuchungProvider.CreateLagerbuchung(Mandant,
                    Lagerbewegungsart,
                    artikel,
                    variante,
                    menge,
                    zielLagerplatz.PlatzHandle,
                    true, // Beleginfomation verwenden
                    pos.Liefertermin,
                    pos.Parent.Belegjahr);

                // Null means the provider built no booking; the caller then adds nothing for this
                // stock position.
                if (buchung == null)
                    return null;

                // A resolved place replaces the provider's place only when it is positive and
                // differs from it. A resolved 0 keeps the provider's value.
                if (buchung.HerkunftsLagerplatz == null)
                    buchung.HerkunftsLagerplatz = herkunftsLagerplatz;
                else
                {
                    if (buchung.HerkunftsLagerplatz.PlatzHandle != herkunftsLagerplatz.PlatzHandle &&
                        herkunftsLagerplatz.PlatzHandle > 0)
                        buchung.HerkunftsLagerplatz = herkunftsLagerplatz;
                }

                // Same rule for the target: fill it when empty, and override it only with a
                // positive, different resolved place.
                if (buchung.ZielLagerplatz == null)
                    buchung.ZielLagerplatz = zielLagerplatz;
                else
                {
                    if (buchung.ZielLagerplatz.PlatzHandle != zielLagerplatz.PlatzHandle &&
                        zielLagerplatz.PlatzHandle > 0)
                        buchung.ZielLagerplatz = zielLagerplatz;
                }

                // Meldungstext für Bestandspositionen
                var meldungsText = $"Konsi-Lager: {Beleg.Belegart.Bezeichnung} ({Beleg.BelegnummerFormatiert}) - {Beleg.A0Konto}";
                buchung.MeldungsText = meldungsText;
                buchung.Status = 0; // erzwingt Eintrag in Warteschlange
                buchung.Zugangskennung = string.Empty; // Nummernkreis für Kennungen im Batch vermeiden.
                // The formatted document number becomes the booking reference, linking stock
                // movements to this document.
                buchung.Referenz = Beleg.BelegnummerFormatiert;

                // Purchase price: invoices use the line's internal total price. Other documents,
                // and invoices with a total of 0, use the variant's average purchase price times
                // the booked quantity.
                var ekPreis = 0M;
                if (pos.Parent.Erfassungsart == Erfassungsart.Rechnung)
                {
                    ekPreis = pos.GesamtpreisInternEW;
                }

                if (ekPreis == 0)
                {
                    // The article number is quoted with ToSqlString; the mandant id and variant id
                    // are numeric and inserted directly.
                    var strWhere =
                        $"Mandant = {Mandant.Id} AND Artikelnummer = {artikel.Artikelnummer.ToSqlString()} AND AuspraegungID = {variante.AuspraegungID}";
                    // The ReadUncommitted hint reads without shared locks, so rows not yet
                    // committed are also visible. Example: MittlererEK 2.50 and MengeLager 4 give
                    // 10.00.
                    var mek = Mandant.MainDevice.Lookup.GetDecimal("MittlererEK", "ELBELORArtikelVarianten WITH(ReadUncommitted)",
                        strWhere);
                    ekPreis = mek * buchung.MengeLager;
                }

                buchung.Einstandspreis = ekPreis;


                if (buchung.Message == null)
                    buchung.Message = new Message();
                // Each call adds the handler to this booking's message object, so provider
                // messages go to KonsiLagerFunctions.Message_MessageBox.
                buchung.Message.MessageBox += KonsiLagerFunctions.Message_MessageBox;

                if (stueck != null)
                    PreparePosRefPaletten(pos, stueck, lagerPosition, buchung);
                else
                    PreparePosRefPaletten(pos, null, lagerPosition, buchung);

                return buchung;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }


        /// <summary>
        /// Fills the source (hLp) and target (zLp) places according to the movement effect. It
        /// returns false only when a relocation ends with both on the same place. Effect values
        /// other than -1, 0 and 1 set neither place and return true.
        /// </summary>
        private bool SetKonsiLagerplaetze(BelegPosition pos, BelegStueckliste stueck, LagerPosition lagerPosition,
            Lagerplatz hLp, Lagerplatz zLp)
        {
            var konsiPlatzIdQuelle = KonsiPlatzIdQuelle;
            var konsiPlatzIdZiel = KonsiPlatzIdZiel;

            switch (LagerbewegungsartWirkung)
            {
                // Abgang
                case -1:
                    // Outgoing movement: only the source is set, to the consignment source place.
                    // Zero falls back to the stock position's place.
                    SetKonsiLagerplatz(lagerPosition, konsiPlatzIdQuelle, hLp);
                    break;

                case 1:
                    // Incoming movement: only the target is set, to the consignment target place,
                    // with the same fallback.
                    SetKonsiLagerplatz(lagerPosition, konsiPlatzIdZiel, zLp);
                    break;

                case 0: // Umlagerung ohne WaWiLagerbuchungen die es ja bei manuellen Konsibuchungen etc. abseits von einem Lagerbewegungsart-Storno gibt -> nur reine Konsilagerbuchungen möglich (oder nichts, wenn Richtung Keine)
                    switch (UmbuchungsRichtung)
                    {
                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachPos:
                            // The consignment place comes first as source: target id, then source
                            // id, then the stock position's own place. Example: Ziel 0, Quelle 7,
                            // position place 12 gives 7 to 12.
                            hLp.PlatzHandle = KonsiPlatzIdZiel;
                            hLp.Kurzbezeichnung =
                                KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, hLp.PlatzHandle);
                            if (hLp.PlatzHandle == 0)
                            {
                                if (KonsiPlatzIdQuelle > 0)
                                {
                                    hLp.PlatzHandle = KonsiPlatzIdQuelle;
                                    hLp.Kurzbezeichnung =
                                        KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, hLp.PlatzHandle);
                                }
                                else
                                {
                                    hLp.PlatzHandle = lagerPosition.PlatzHandle;
                                    hLp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
                                }
                            }


                            zLp.PlatzHandle = lagerPosition.PlatzHandle;
                            zLp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
                            break;

                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungPosNachKonsi:
                            // Mirror of the case above: the consignment place (target id, then
                            // source id, then position place) becomes the target, and the
                            // position's place becomes the source.
                            zLp.PlatzHandle = KonsiPlatzIdZiel;
                            zLp.Kurzbezeichnung =
                                KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, zLp.PlatzHandle);
                            if (zLp.PlatzHandle == 0)
                            {
                                if (KonsiPlatzIdQuelle > 0)
                                {
                                    zLp.PlatzHandle = KonsiPlatzIdQuelle;
                                    zLp.Kurzbezeichnung =
                                        KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, zLp.PlatzHandle);
                                }
                                else
                                {
                                    zLp.PlatzHandle = lagerPosition.PlatzHandle;
                                    zLp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
                                }
                            }


                            hLp.PlatzHandle = lagerPosition.PlatzHandle;
                            hLp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
                            break;

                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptlagerNachKonsi:
                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptlager:
                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWeNachKonsi:
                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptWe:
                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWaNachKonsi:
                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptWa:
                            // hlpId is the main place for the chosen direction. The article's own
                            // place is used for main stock, the main goods-in place for goods-in,
                            // and the main goods-out place for the goods-out pair (default
                            // branch).
                            int hlpId;
                            string artikelNr;
                            switch (UmbuchungsRichtung)
                            {
                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptlagerNachKonsi:
                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptlager:
                                    artikelNr = stueck != null ? stueck.Artikelnummer : pos.Artikelnummer;
                                    hlpId = KonsiLagerData.GetArtikelLagerplatz(Mandant, artikelNr);
                                    break;

                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWeNachKonsi:
                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKonsiNachHauptWe:
                                    hlpId = LagerFunctions.HauptWareneingangsLagerplatz();
                                    break;
                                default:
                                    hlpId = LagerFunctions.HauptWarenausgangsLagerplatz();
                                    break;
                            }

                            // The directions ending in NachKonsi book from the main place to the
                            // consignment target. The reverse directions book from the consignment
                            // target to the main place.
                            switch (UmbuchungsRichtung)
                            {
                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptlagerNachKonsi:
                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWeNachKonsi:
                                case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungHauptWaNachKonsi:
                                    hLp.PlatzHandle = hlpId;
                                    zLp.PlatzHandle = KonsiPlatzIdZiel;
                                    break;

                                default:
                                    hLp.PlatzHandle = KonsiPlatzIdZiel;
                                    zLp.PlatzHandle = hlpId;
                                    break;
                            }

                            hLp.Kurzbezeichnung = KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, hLp.PlatzHandle);
                            zLp.Kurzbezeichnung = KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, zLp.PlatzHandle);
                            break;

                        case KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKeine:
                            // Direction Keine books from the consignment source to the consignment
                            // target place.
                            hLp.PlatzHandle = KonsiPlatzIdQuelle;
                            hLp.Kurzbezeichnung =
                                KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, hLp.PlatzHandle);

                            zLp.PlatzHandle = KonsiPlatzIdZiel;
                            zLp.Kurzbezeichnung =
                                KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, zLp.PlatzHandle);

                            break;

                        default:
                            // An unknown direction stops the preparation with error 25020.
                            throw new OfficeLineException(25020,
                                Resources.ErrUmbuchungsRichtung);
                    }

                    // A source still at 0 after the direction logic falls back to the consignment
                    // source place, then to the stock position's place.
                    if (hLp.PlatzHandle == 0)
                    {
                        if (KonsiPlatzIdQuelle > 0)
                        {
                            hLp.PlatzHandle = KonsiPlatzIdQuelle;
                            hLp.Kurzbezeichnung =
                                KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, hLp.PlatzHandle);
                        }
                        else
                        {
                            hLp.PlatzHandle = lagerPosition.PlatzHandle;
                            hLp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
                        }
                    }

                    // The target fallback uses the consignment source place too, not the target
                    // place.
                    if (zLp.PlatzHandle == 0)
                    {
                        if (KonsiPlatzIdQuelle > 0)
                        {
                            zLp.PlatzHandle = KonsiPlatzIdQuelle;
                            zLp.Kurzbezeichnung =
                                KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, zLp.PlatzHandle);
                        }
                        else
                        {
                            zLp.PlatzHandle = lagerPosition.PlatzHandle;
                            zLp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
                        }
                    }

                    // Example: direction Keine with both consignment ids 0. Both sides fall back
                    // to the position's place, so the method returns false and no booking is made.
                    if (hLp.PlatzHandle == zLp.PlatzHandle)
                        return false;
                    break;
            }

            return true;
        }

        /// <summary>
        /// A place id of 0 falls back to the stock position's place and its short name. Otherwise
        /// the short name is looked up only when none is set yet.
        /// </summary>
        private void SetKonsiLagerplatz(LagerPosition lagerPosition, int platzId, Lagerplatz lp)
        {
            lp.PlatzHandle = platzId;
            if (lp.PlatzHandle == 0)
            {
                lp.PlatzHandle = lagerPosition.PlatzHandle;
                lp.Kurzbezeichnung = lagerPosition.Kurzbezeichnung;
            }

            if (string.IsNullOrEmpty(lp.Kurzbezeichnung))
                lp.Kurzbezeichnung = KonsiLagerData.GetLagerplatzKurzbezeichnung(Mandant, lp.PlatzHandle);
        }

        /// <summary>
        ///     zentrale Sammlung der Buchungen für die virtuellen Stellplätze bei Konsi-Lagerungen (von der normalen Beleg-Logik
        ///     zu befüllen)
        ///     NachRechenLauf: BA->LS: von Pos- zu Pos-/Stücklisten-Bezug (letzteres nicht gesetzt)
        /// </summary>
        /// <param name="platzIdLagerposition"></param>
        /// <param name="buchungen"></param>
        /// <param name="keyBelPosId"></param>
        /// <param name="keyBelPosStId"></param>
        private void InsertPositionLagerbuchungen(int platzIdLagerposition,
            IList<LagerplatzBuchungContainer> buchungen, int keyBelPosId, int? keyBelPosStId)
        {
            // An empty list adds no key, so no empty entries reach the handle upsert.
            if (!buchungen.Any())
                return;

            // Key of line id, component id (0 when none) and place. Example: two leaves of one
            // top-level component on place 5 share one key, and their bookings end up in the same
            // list.
            var key = MakePosStueckKey(keyBelPosId, keyBelPosStId ?? 0, platzIdLagerposition);
            if (LagerbuchungenByPosDictionary.ContainsKey(key))
                LagerbuchungenByPosDictionary[key].AddRange(buchungen);
            else
                LagerbuchungenByPosDictionary.Add(key, buchungen.ToList());
        }

        /// <summary>
        /// für builtin-GARRITIX-Handler, die nach dem typischen Lastschema: BelegNeu-Erfasssen-> BelegSave-Wegspeichern arbeiten und gar keine zusätzlichen Custom-Handler (wie das KonsiGarritixHandler-Ökosystem) mal haben (wollen)
        /// </summary>
        public static void SaveLagerbuchungMEKFix(List<LagerplatzBuchungContainer> lagerbuchungen, Mandant man)
        {
            // An empty list returns before any database call.
            if (lagerbuchungen.Count == 0)
                return;

            // Only bookings with a positive BestandsHandle are updated; bookings without a stock
            // record are skipped.
            foreach (var buchung in lagerbuchungen.Where(e => e.BestandsHandle > 0))
            {
                // MEK und EK synchronisieren: Wenn der Wert am Bestand 0 ist, wird er aus Einstandspreis und MengeLager der Buchung gesetzt
                if (buchung.MittlererEKPreis == 0 && buchung.MengeLager > 0)
                    man.MainDevice.Execute(
                        "update ELBELORLagerplatzbuchungen set MEK = Einstandspreis / MengeLager where Mandant = @manId and BestandsID = @bestandsId",
                        new
                            { manId = man.Id, bestandsId = buchung.BestandsHandle });
            }
        }
    }
}
