/*
 * Turns the pallet movements captured on a mobile-data document into stock reservation changes,
 * according to the reservation mode of the document type. Process must run first: it stores the
 * build engine, the client and the mode that every later step reads. Prepared reads the pallet
 * delta from the pallet manager, flattens it and, depending on the mode, marks existing
 * reservations deleted, rejects re-reservation, or reduces old reservations and creates new ones.
 * All changes gather in the reservation cache and the target-document handler, and Executing saves
 * both before the document is built. Warnings collected along the way are exposed through
 * AfterExecuteWarnings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using JetBrains.Annotations;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Pre-builder that only works with an engine implementing IMdeBuildEnginePaletten; Process
    /// throws an ArgumentException for any other builder.
    /// </summary>
    [UsedImplicitly]
    public class PalettenReservierungHandler : IPreBuilder, IPreBuilderExecutable, IPreBuilderWithWarnings
    {
        #region fields

        /// <summary>
        /// Set in Process; every Prepare step reads the prepared document and the pallet manager
        /// through it.
        /// </summary>
        private IMdeBuildEnginePaletten _builder = null;
        private Mandant _man;
        /// <summary>
        /// Reservation mode taken from the document type in Process; selects which branch Prepared
        /// runs.
        /// </summary>
        private MdeReservierungModes _modus;
        #endregion

        #region privates
        #region Vorbereiten

        /// <summary>
        /// Converts the pallet position reference delta into one flat entry per pallet, position
        /// and charge, so that later steps can filter by sign of MengeBasis.
        /// </summary>
        private List<PalReferenceFlat> FlatDifference(PalPosReferenceItemCollection palRefDiffs)
        {
            return PalReferenceFlat.FromPalPosReferenceItemCollection(palRefDiffs);
        }

        /// <summary>
        /// Only negative entries, meaning quantity taken from a pallet, are checked. Stored
        /// reservations are read straight from the database for the shipping unit, year and
        /// position, and the first one found aborts the whole preparation with its BelId in the
        /// message.
        /// </summary>
        private void PrepareErneuteReservierungNichtZulaessig(List<PalReferenceFlat> palRefDiffs)
        {
            foreach (var diff in palRefDiffs.Where(d => d.MengeBasis < 0))
            {
                var reservierungen = ReservierungData.GetVersandeinheitReservierungen(_man, diff.Versandeinheit, diff.BelegJahr, diff.StId);
                if (reservierungen.Any())
                    throw new OfficeLineException(string.Format(Properties.Resources.ErrVersandeinheitBereitsFuerFaReserviert, $"{diff.Versandeinheit}:{diff.BelegJahr}", reservierungen[0].BelId));
            }
        }

        /// <summary>
        /// Collects every reservation that is changed, deleted or newly created during Prepared;
        /// Executing writes its ReservierungenChanged and NewReservierungen in one save.
        /// </summary>
        private readonly ReservierungenCache reservierungenCache = new ReservierungenCache();
        #region erneute Reservierung zulässig

        /// <summary>
        /// Builds new reservations from the prepared document itself rather than from the delta:
        /// only captured or changed positions with a positive quantity, and only pallets with a
        /// positive quantity, produce a reservation.
        /// </summary>
        private void PrepareErneuteReservierungZulaessig()
        {
            foreach (var pos in _builder.VorbereiteterBeleg.PositionenFlattern().Where((p) => (p.PosType == MdePositionsType.BelnetorBelegPosition || p.PosType == MdePositionsType.BelnetorBelegPositionChanged) && p.MengeBasis > 0))
            {
                foreach (var refe in pos.Referenzen)
                {
                    // The reference's own BelID wins when it is positive; otherwise the parent
                    // document's reference is used.
                    int? refBelId = refe.ReferenzBelID > 0 ? refe.ReferenzBelID : pos.Parent.ReferenzBelID;
                    if (refBelId == 0) continue; // keine erneute Reservierung wenn Referenz nicht erfasst ist

                    foreach (var pal in refe.Paletten.Where(p => p.MengeBasis > 0))
                    {
                        // One reservation per pallet; MengeLager is the base quantity converted to
                        // the stock unit by the position's quantity calculator.
                        var res = new Reservierung(_man)
                        {
                            Mandant = _man.Id,
                            Type = DispositionsTyp.WARESRSVOFADCH,
                            ReservierungWirkung = Integration.Reservierung.Const.Enums.ReservierungWirkung.InDisposition,
                            BelId = refBelId,
                            BelPosId = refe.ReferenzBelPosID,
                            Artikelnummer = pos.Artikelnummer,
                            AuspraegungId = pos.AuspraegungID,
                            MdeBelId = pos.MdeBelID,
                            MdeBelPosId = pos.MdeBelPosID,
                            MengeBasis = pal.MengeBasis,
                            MengeLager = pos.MengenCalculator.GetMenge(pal.MengeBasis.GetValueOrDefault(), ArtikelMengenart.OE),
                            Versandeinheit = pal.Palette().Versandeinheit,
                            Belegjahr = pal.Palette().Belegjahr,
                            StId = pal.PalettePosition()?.StID,
                            PlatzID = pos.LagerPlatzID,
                            StatusBenutzer = pos.Parent.MdeErfasser,
                            StatusDatum = pos.Parent.Belegdatum
                        };

                        // With one charge only the charge name is copied and the pallet quantity
                        // stays.
                        if (refe.Chargen.Count == 1) res.Charge = refe.Chargen[0].Charge;
                        else if (refe.Chargen.Count > 1)
                        {
                            // With several charges the original reservation takes the first
                            // charge's quantity, replacing the pallet quantity. For charges A=5,
                            // B=3 and C=2 it gets 5 and clones are added for index 2 (2) and then
                            // index 1 (3).
                            res.Charge = refe.Chargen[0].Charge;
                            res.MengeBasis = refe.Chargen[0].Menge;
                            res.MengeLager = pos.MengenCalculator.GetMenge(res.MengeBasis.GetValueOrDefault(), ArtikelMengenart.OE);

                            for (int i = refe.Chargen.Count - 1; i > 0; i--)
                            {
                                // Clones are taken after res already holds the first charge and
                                // its quantities; each clone then takes its own charge's base
                                // quantity and converted stock quantity.
                                var newRes = res.Clone();
                                newRes.MengeBasis = refe.Chargen[i].Menge;
                                newRes.MengeLager = pos.MengenCalculator.GetMenge(refe.Chargen[i].Menge.GetValueOrDefault(), ArtikelMengenart.OE);

                                reservierungenCache.AddChanged(newRes);
                            }
                        }

                        reservierungenCache.AddChanged(res);
                    }
                }
            }
        }
        #endregion

        #region Reservierung löschen

        /// <summary>
        /// Marks deleted every cached reservation of both reservation types that matches shipping
        /// unit, year, position and charge of each delta entry, whatever the entry's sign.
        /// </summary>
        private void PrepareReservierungLoeschen(List<PalReferenceFlat> palRefDiffs)
        {
            foreach (var diff in palRefDiffs)
            {
                var reservierungen = reservierungenCache.Get(_man, diff.Versandeinheit, diff.BelegJahr, diff.StId, diff.Charge, DispositionsTyp.WARESRSVOFADCH);
                PrepareReservierungLoeschen(reservierungen);

                reservierungen = reservierungenCache.Get(_man, diff.Versandeinheit, diff.BelegJahr, diff.StId, diff.Charge, DispositionsTyp.WARESRSVMDE);
                PrepareReservierungLoeschen(reservierungen);
            }
        }

        /// <summary>
        /// Deletion is only flagged here; Executing writes it together with the other changes.
        /// </summary>
        private void PrepareReservierungLoeschen(IEnumerable<Reservierung> reservierungen)
        {
            foreach (var res in reservierungen)
            {
                res.IstGeloescht = true;
                reservierungenCache.AddChanged(res);
            }
        }

        #endregion

        #region erneute Reservierung als Teilmenge mit Sollbelegmenge

        /// <summary>
        /// Holds the target-document references whose processed quantities are reduced below;
        /// Executing saves them after the reservations.
        /// </summary>
        private readonly SollBelegeHandler sollBelegHandler = new SollBelegeHandler();

        /// <summary>
        /// Reduces existing reservations by the quantity taken off a pallet, adjusts the linked
        /// target-document quantities and then creates fresh reservations for what the document now
        /// holds.
        /// </summary>
        private void PrepareErneuteReservierungTeilmengeMitSollbelegMenge(List<PalReferenceFlat> palRefDiffs)
        {
            foreach (var diff in palRefDiffs.Where(d => d.MengeBasis < 0))
            {
                var reservierungen = reservierungenCache.Get(_man, diff.Versandeinheit, diff.BelegJahr, diff.StId, diff.Charge, DispositionsTyp.WARESRSVOFADCH);


                // Quantity still to be released for this entry; it shrinks as reservations are
                // consumed.
                decimal remMenge = Math.Abs(diff.MengeBasis);
                foreach (var vcRes in reservierungen)
                {
                    MdeBelegPositionReferenz sollPosRef = null;
                    // Only reservations created from a captured document can be linked to a
                    // target-document reference; a failed lookup adds a warning instead of
                    // stopping.
                    if (vcRes.MdeBelId > 0)
                    {
                        sollPosRef = sollBelegHandler.GetSollBelegPositionReferenzForReservierung(_man, vcRes);
                        if (sollPosRef == null)
                            AfterExecuteWarnings.Add(string.Format(Properties.Resources.ErrFailedToGetSollBelegPositionReservierung, vcRes.MdeBelId, vcRes.MdeBelPosId));
                    }

                    var palPos = _builder.PalettenManager.GetPalettePosStamm(diff.Versandeinheit, diff.BelegJahr, diff.StId);

                    // A reservation is deleted outright if the remaining quantity covers it and it
                    // does not exceed the pallet position, or if this is the first reduction and
                    // the quantity differs from the pallet position. Example: entry -10, pallet
                    // position 8, reservations 6 and 5: the first is deleted and, since 10 >= 8, 8
                    // is subtracted, leaving 2; the second goes to the else branch and drops to 3.
                    if (remMenge >= vcRes.MengeBasis && vcRes.MengeBasis <= palPos?.MengeBasis
                        || remMenge == Math.Abs(diff.MengeBasis) && remMenge != palPos?.MengeBasis)
                    {
                        vcRes.IstGeloescht = true;

                        // wenn die aktuelle zu löschende Menge grösser ist als die Menge der Palettenposition wird nur die Palettenmenge abgezogen (Differenz-Menge)
                        decimal subMengeBasis = remMenge >= palPos?.MengeBasis ? palPos.MengeBasis.GetValueOrDefault() : vcRes.MengeBasis.GetValueOrDefault();
                        // At most the pallet position's quantity is released per reservation, so
                        // remMenge never loses more than the pallet held.
                        remMenge -= subMengeBasis;

                        if (sollPosRef != null)
                        {
                            sollPosRef.MengeVerarbeitet -= subMengeBasis;
                            if (sollPosRef.Parent.MengeVerarbeitet > 0)
                            {
                                sollPosRef.Parent.MengeVerarbeitet -= subMengeBasis;
                            }
                        }
                    }
                    else
                    {
                        // Partial reduction: the rest is taken from this reservation, the stock
                        // quantity is recomputed from the article's units, and a result of zero
                        // also deletes it.
                        vcRes.MengeBasis -= remMenge;
                        var art = ArtikelData.Get(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, vcRes.Artikelnummer);
                        vcRes.RefreshMengeLager(new MengenCalculator(art));
                        if (vcRes.MengeBasis == decimal.Zero) vcRes.IstGeloescht = true;

                        if (sollPosRef != null)
                        {
                            sollPosRef.MengeVerarbeitet -= remMenge;
                            if (sollPosRef.Parent.MengeVerarbeitet > 0)
                            {
                                sollPosRef.Parent.MengeVerarbeitet -= remMenge;
                            }
                        }

                        // Everything left has been released; further reservations in the loop then
                        // have nothing subtracted.
                        remMenge = decimal.Zero;
                    }

                    reservierungenCache.AddChanged(vcRes);
                    // The target-document reference and its document are flagged as unprocessed
                    // again so that they are picked up once more.
                    if (sollPosRef != null)
                    {
                        sollPosRef.IstVerarbeitet = false;
                        sollPosRef.Parent.Parent.IstBearbeitet = false;
                        sollPosRef.Parent.Parent.IstVerarbeitet = false;
                    }
                }
            }

            // Runs after all reductions so that the new reservations are added on top of the
            // reduced ones in the same cache.
            PrepareErneuteReservierungZulaessig();
        }

        #endregion

        #region sonstige Methoden

        /// <summary>
        /// Only runs when a PalettenSplitter is registered among the pre-builders. For each split
        /// pallet whose source sits inside a parent pallet, the resulting pallet is attached to
        /// that parent and the source is removed from it.
        /// </summary>
        private void ChangePalVerbundAfterPrepare(List<MdeBelegPositionReferenzPal> splittedPaletten)
        {
            if (_builder.PreBuilders.Exists(p => p.GetType() == typeof(PalettenSplitter)) == false)
                return;

            foreach (var splittedPal in splittedPaletten)
            {
                var bew = splittedPal.GetPaletteBewegung();
                if (bew == null) continue;

                var copiedPal = _builder.PalettenManager.GetPaletteStamm(bew.PalPosRef.Versandeinheit, bew.PalPosRef.Belegjahr);

                if (copiedPal.VaterPalette == null)
                    continue;

                var resultPal = _builder.PalettenManager.GetPaletteStamm(bew.PalPosResult.Versandeinheit, bew.PalPosResult.Belegjahr);

                _builder.PalettenManager.AddPalette2Palette(copiedPal.VaterPalette, resultPal);
                _builder.PalettenManager.RemovePaletteFromVater(copiedPal);
            }
        }

        #endregion
        #endregion
        #endregion

        #region IPreBuilder Members

        /// <summary>Vorbereitung zum Ausführen dieses Preprozesses</summary>
        public void Prepared()
        {
            // Without reservation handling nothing is prepared, and Executing then saves empty
            // lists.
            if (_modus == MdeReservierungModes.MdeOhneReservierung)
                return;

            var difflist = _builder.PalettenManager.PalettenDataProvider.GetProcessingDelta();
            var palRefDiffs = FlatDifference(difflist);
            var palRefIntersection = palRefDiffs.Where(p => p.MengeBasis != 0).ToList(); // Versandeinheiten werden weder erfasst noch Reservierungen gelöscht wenn die neuste Bewegung 0 ergibt (Löschen der Versandeinheit)

            // Entries with a zero delta are looked at again only in the delete and partial modes.
            if (_modus == MdeReservierungModes.MdeReservierungLoeschen || _modus == MdeReservierungModes.ModeErneuteReservierungTeilmengeMitSollbelegMenge)
            {
                // ermittle alle Palettenpositionen, auf die keine Bewegung in einer anderen erfassten Position mehr vorhanden ist und somit die gesamte Menge gelöscht wird
                // bestimme die Gesamtmenge der Palettenposition (alle evt. vorhandenen Chargenmengen zusammengezählt)
                // ermittle anschliessend den Differenzwert, welcher die Summe der Bewegungen der aktuellen Kombi Varversandeinheit->Versandeinheit/Artikel ersatzlos zum Löschen anstehen
                var palRefZeroIntersection = palRefDiffs.Where(p => p.MengeBasis == 0).ToList();
                foreach (var diff in palRefZeroIntersection)
                {
                    // Zero entries for pallets that no reference of the prepared document contains
                    // are left at zero and dropped below.
                    if (diff.MengeBasis == 0)
                    {
                        // überspringen, wenn diese PalRef nicht im vorbereiteten Beleg enthalten ist
                        MdeBelegPositionReferenz vcRes = _builder.VorbereiteterBeleg.Positionen.SelectMany(p => p.Referenzen).FirstOrDefault(b => b.Paletten.Exists(p => p.Versandeinheit == diff.Versandeinheit && p.Belegjahr == diff.BelegJahr));
                        if (vcRes == null)
                            continue;
                    }

                    var pal = _builder.PalettenManager.GetPalettePos(diff.Versandeinheit, diff.BelegJahr, diff.StId);

                    // The charge is matched case-insensitively and only its quantity is released;
                    // without a charge the whole position quantity is used. A position of 12
                    // without a charge becomes an entry of -12.
                    decimal addMenge = !string.IsNullOrEmpty(diff.Charge) ? pal.Chargen.FirstOrDefault(c => c.Charge.ToLower() == diff.Charge.ToLower()).Menge : pal.MengeBasis.GetValueOrDefault();

                    diff.MengeBasis = addMenge * -1;
                }

                palRefIntersection.AddRange(palRefZeroIntersection.Where(d => d.MengeBasis != 0)); // die ermittelten Differenzwerte werden noch zu den anderen Differenzwerte hinzugefügt
            }

            // Delete mode ends here in effect, as none of the branches below handle it.
            if (_modus == MdeReservierungModes.MdeReservierungLoeschen)
                PrepareReservierungLoeschen(palRefIntersection);

            // Re-reservation applies only to documents that reference a production order (type
            // "FA") with a nonzero ID.
            if (_builder.VorbereiteterBeleg.ReferenzBelID.GetValueOrDefault() == 0 || _builder.VorbereiteterBeleg.ReferenzTyp != "FA")
                return;

            if (_modus == MdeReservierungModes.MdeErneuteReservierungNichtZulaessig)
                PrepareErneuteReservierungNichtZulaessig(palRefIntersection);
            else if (_modus == MdeReservierungModes.MdeErneuteReservierungZulaessig)
            {
                // The result pallets are refreshed first so that the pallet hierarchy and the new
                // reservations see the pallets after splitting.
                var splittedPaletten = _builder.VorbereiteterBeleg.UpdateResultPaletten(_builder.PalettenManager);
                ChangePalVerbundAfterPrepare(splittedPaletten);

                PrepareErneuteReservierungZulaessig();
            }
            else if (_modus == MdeReservierungModes.ModeErneuteReservierungTeilmengeMitSollbelegMenge)
            {
                var splittedPaletten = _builder.VorbereiteterBeleg.UpdateResultPaletten(_builder.PalettenManager);
                ChangePalVerbundAfterPrepare(splittedPaletten);

                PrepareErneuteReservierungTeilmengeMitSollbelegMenge(palRefIntersection);
            }
        }

        /// <summary>Ausführung nach Bildung des Belegs</summary>
        public void Executed()
        { }

        /// <summary>Ausführung vor Bildung des Belegs</summary>
        public void Executing()
        {
            // Changed and new reservations are saved together before the target-document changes.
            var allReservierungen = new ReservierungenList();
            allReservierungen.AddRange(reservierungenCache.ReservierungenChanged.Values);
            allReservierungen.AddRange(reservierungenCache.NewReservierungen);

            ReservierungData.Save(_man, allReservierungen, true);

            sollBelegHandler.Save(_man);
        }

        /// <summary>Übergibt den Builder</summary>
        /// <param name="mdeBuilder">Der zu verwende Builder (abgekapselt über Interface)</param>
        public void Process(MdeBuildBase mdeBuilder)
        {
            // The builder is checked before anything is stored, so a failed check leaves the
            // fields unset.
            if (!(mdeBuilder is IMdeBuildEnginePaletten))
                throw new ArgumentException(string.Format(Properties.Resources.ErrorArgumentInterfaceNotImlemented, nameof(IMdeBuildEnginePaletten)));

            _builder = mdeBuilder as IMdeBuildEnginePaletten;
            _man = _builder.Mandant;
            // The mode is read as the enum value of the document type's reservation setting; a
            // null setting throws here.
            _modus = (MdeReservierungModes)_builder.MdeBelegart.Reservierung.Value;
        }

        /// <summary>
        /// Filled only by the partial-quantity mode when a reservation's target-document reference
        /// cannot be found.
        /// </summary>
        public List<string> AfterExecuteWarnings { get; private set; } = new List<string>();

        #endregion
    }
}
