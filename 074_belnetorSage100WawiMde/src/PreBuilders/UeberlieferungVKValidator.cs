/*
 * Stops a sales document with an exception when its quantities would deliver more against linked
 * sales process positions than a configured percentage allows. Process acts only for sales
 * documents when a tenant property is on and the sales-order document type has a positive
 * delivered-statistics effect. It groups the nonzero references of article positions by process
 * position, article and variant, adds matching references without a process position, and passes
 * each total base quantity to ValidateVorgangsPosition. That method compares the ordered and
 * delivered amounts against a second tenant property.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Properties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
// ReSharper disable InconsistentNaming

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    /// <summary>
    /// Statistikebenenprüfung für VK-Belege
    /// </summary>
    public class UeberlieferungVKValidator : IPreBuilder
    {
        /// <summary>
        /// Vollzählige VK-Bestellzuordnung wird geprüft
        /// </summary>
        /// <param name="mdeBuilder">Builder</param>
        public void Process(MdeBuildBase mdeBuilder)
        {
            var man = mdeBuilder.Mandant;

            // wenn das FOE nicht aktiv ist
            if (!mdeBuilder.MdeBelegart.IstVKBeleg ||
                !man.PropertyManager.GetValue(250200469).ToBoolean())
                return;

            // The document type is looked up under the sales-order entry kind with the prepared
            // document's marker; its delivered-statistics effect decides whether any check runs.
            var belegart = new Belegarten().Belegart(man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.VKBestellungBeleg,
                mdeBuilder.VorbereiteterBeleg.Belegkennzeichen);

            // wenn keine gl-wirksame belegart
            if (belegart.GleichgewichtsStatistikGeliefertWirkung <= 0)
                return;

            // First group set: references tied to a process position (VorPosID > 0) without a
            // parts-list link (ReferenzBelPosStID 0).
            var refStuecklisten = mdeBuilder.VorbereiteterBeleg
                .Positionen.Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001)
                .SelectMany(p => p.Referenzen)
                .Where(r => r.Menge != 0 && r.VorPosID > 0 && r.ReferenzBelPosStID == 0)
                .GroupBy(k => new { k.VorPosID, k.Parent.Artikelnummer, k.Parent.AuspraegungID });

            // References with no process position are grouped only by article and variant, so
            // their quantity can be added to each process-position group of the same article.
            var refArtikel = mdeBuilder.VorbereiteterBeleg
                .Positionen.Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001)
                .SelectMany(p => p.Referenzen)
                .Where(r => r.Menge != 0 && r.VorPosID == 0 && r.ReferenzBelPosStID == 0)
                .GroupBy(k => new { k.Parent.Artikelnummer, k.Parent.AuspraegungID });

            // positionen auf GrosslieferPos. prüfen
            foreach (var refStueckliste in refStuecklisten)
            {
                // Example: a group with MengeBasis 4 and 6, plus unassigned references of the same
                // article totalling 2, gives mengeBasis 12; if no unassigned group matches, 0 is
                // added.
                decimal artikelMengeAusgelagert = refArtikel.FirstOrDefault(b => b.Key.Artikelnummer == refStueckliste.Key.Artikelnummer &&
                                                                                 b.Key.AuspraegungID == refStueckliste.Key.AuspraegungID)?.Sum(b => b.MengeBasis.GetValueOrDefault()) ?? 0;

                decimal mengeBasis = refStueckliste.Sum(r => r.MengeBasis.GetValueOrDefault()) + artikelMengeAusgelagert;

                ValidateVorgangsPosition(man, refStueckliste.Key.VorPosID, refStueckliste.Key.Artikelnummer, refStueckliste.Key.AuspraegungID, mengeBasis);
            }

            // eine Artikelobjekt kann mehrmals auf verschiedene Stücklistenobjekte ausgelagert sein
            var refAufloesungStuecklisten = mdeBuilder.VorbereiteterBeleg
                .Positionen.Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001)
                .SelectMany(p => p.Referenzen)
                .Where(r => r.Menge != 0 && r.VorPosID > 0 && r.ReferenzBelPosStID != 0)
                .GroupBy(k => new { k.VorPosID, k.Parent.Artikelnummer, k.Parent.AuspraegungID });

            // The second pair of group sets covers references with a parts-list link
            // (ReferenzBelPosStID != 0), again split by whether a process position is set.
            var refVerkaufStueckpreis = mdeBuilder.VorbereiteterBeleg
                .Positionen.Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001)
                .SelectMany(p => p.Referenzen)
                .Where(r => r.Menge != 0 && r.VorPosID == 0 && r.ReferenzBelPosStID != 0)
                .GroupBy(k => new { k.Parent.Artikelnummer, k.Parent.AuspraegungID });

            // stücklistenauflösung prüfen
            foreach (var refStueckliste in refAufloesungStuecklisten)
            {
                decimal artikelMengeBasis = 0;

                foreach (var position in refStueckliste)
                {
                    // Each reference's sales parts-list entry is loaded by its id and the tenant
                    // id; a reference whose entry is not found adds nothing.
                    var verkaufStueckliste = man.MainDevice.Entities.VKBelegeStuecklisten.GetItem(position.ReferenzBelPosStID, man.Id);

                    if (verkaufStueckliste != null)
                    {
                        // Dividing by the entry's quantity factor turns the component base
                        // quantity back into article quantity, e.g. 12 with factor 4 gives 3; a
                        // factor of 0 is treated as 1 to avoid division by zero.
                        artikelMengeBasis += position.MengeBasis.GetValueOrDefault() / (verkaufStueckliste.MengeFaktorValue == 0 ? 1 : verkaufStueckliste.MengeFaktorValue);
                    }
                }

                // Unassigned parts-list references of the same article are added without dividing
                // by any factor.
                decimal mengeBasis = artikelMengeBasis + (refVerkaufStueckpreis.FirstOrDefault(b => b.Key.Artikelnummer == refStueckliste.Key.Artikelnummer &&
                                                                                                   b.Key.AuspraegungID == refStueckliste.Key.AuspraegungID)?.Sum(b => b.MengeBasis.GetValueOrDefault()) ?? 0);

                ValidateVorgangsPosition(man, refStueckliste.Key.VorPosID, refStueckliste.Key.Artikelnummer, refStueckliste.Key.AuspraegungID, mengeBasis);
            }
        }

        private void ValidateVorgangsPosition(Renlarex.OfficeLine.Engine.Mandant man, int? vorPosId, string artikelnummer, int auspraegungId, decimal mengeBasis)
        {
            // The read uses readuncommitted, so it can see uncommitted rows of other transactions;
            // if no position exists for this tenant and id, no check is made.
            var vorgangsPosition = man.MainDevice.QueryFirstOrDefault<VorgangPos>(
                "select VorID, GGBestellt, GGGeliefert from KHKVKVorgaengePositionen with (readuncommitted) where Mandant = @Mandant and VorPosId = @VorPosId", new
                {
                    Mandant = man.Id,
                    VorPosId = vorPosId
                });

            if (vorgangsPosition == null)
                return;

            // The tolerance percentage comes from a tenant property; a negative value turns the
            // check off.
            decimal prozLieferung = man.PropertyManager.GetValue(250200470).ToDecimal();

            // prozent einstellung
            if (prozLieferung < 0m)
                return;

            // Example: ordered 100, already delivered 80, this document 30 gives aktuellGeliefert
            // 110, prozGesamt 110 and overage 10; a tolerance of 5 throws, a tolerance of 10 does
            // not.
            decimal aktuellGeliefert = vorgangsPosition.GGGeliefert + mengeBasis;
            // This start value is always replaced by one of the branches below.
            decimal mengeLieferungAktuell = prozLieferung;

            if (vorgangsPosition.GGBestellt != 0)
            {
                var prozGesamt = 100 * aktuellGeliefert / vorgangsPosition.GGBestellt;

                // A negative delivered total also counts as overage: prozGesamt -20 gives 120.
                if (prozGesamt >= 0)
                    mengeLieferungAktuell = prozGesamt - 100;
                else if (prozGesamt < 0)
                    mengeLieferungAktuell = Math.Abs(prozGesamt) + 100;
            }
            else if (vorgangsPosition.GGBestellt == 0 && (BuildAbfData.BestellBelegExists(man, vorgangsPosition.VorID, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.VKBestellungBeleg)))
                mengeLieferungAktuell = 100;
            else
                mengeLieferungAktuell = 0;

            // The check fails only when the overage exceeds the tolerance, so equal values pass;
            // the message carries the process position id and "article:variant".
            if (mengeLieferungAktuell > prozLieferung)
                throw new Renlarex.OfficeLine.Shared.OfficeLineException(25020, string.Format(Resources.ErrVorgangPositionUeberlieferung,
                    vorPosId, string.Format("{0}:{1}", artikelnummer, auspraegungId)));
        }

        /// <summary>
        /// Vorgangsposition Objekt
        /// </summary>
        /// <remarks>
        /// minimale Felder zu beschaffen hier
        /// </remarks>
        private sealed class VorgangPos
        {
            public decimal GGBestellt { get; set; } = 0;

            public decimal GGGeliefert { get; set; } = 0;

            public int VorID { get; set; } = 0;
        }
    }
}
