/*
 * Records a timed run as a saved VerpackVerordnungAusfuehrungzeitenItem and turns flat
 * Inhaltsstoff-per-article rows into packaging group items. Timing takes two calls on the same
 * item: the first sets StartZeit and saves it, and the second sets EndeZeit and the durations and
 * saves it again. The group conversion builds one group per article variant and looks up each
 * Inhaltsstoff at most once per call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Helper
{
    public static class VerpackVerordnungHelper
    {
        public static VerpackVerordnungAusfuehrungzeitenItem GetVerpackVerordnungAusfuehrungzeitenItem(Mandant mandant, string bezeichnung, string memo)
        {
            VerpackVerordnungAusfuehrungzeitenItem item = new()
            {
                Mandant = mandant.Id,
                Bezeichnung = bezeichnung,
                StartZeit = DateTime.Now,
                Memo = memo
            };

            VerpackVerordnungAusfuehrungzeitenData.Save(mandant, item);

            return item;
        }

        public static void RefreshVerpackVerordnungAusfuehrungzeitenItem(Mandant mandant, VerpackVerordnungAusfuehrungzeitenItem item)
        {
            item.EndeZeit = DateTime.Now;
            // Each field holds the whole interval in its own unit, not a component: 90 seconds
            // give DauerStd 0.025, DauerMin 1.5 and DauerSec 90.
            item.DauerStd = ConversionHelper.ToDecimal((item.EndeZeit.GetValueOrDefault() - item.StartZeit).TotalHours);
            item.DauerMin = ConversionHelper.ToDecimal((item.EndeZeit.GetValueOrDefault() - item.StartZeit).TotalMinutes);
            item.DauerSec = ConversionHelper.ToDecimal((item.EndeZeit.GetValueOrDefault() - item.StartZeit).TotalSeconds);

            VerpackVerordnungAusfuehrungzeitenData.Save(mandant, item);
        }

        public static List<VerpackVerordnungGruppeItem> InhaltsstoffeToVerpackungsgruppe(Mandant mandant, IEnumerable<InhaltsstoffArtikelItem> items)
        {
            if (items == null) return new List<VerpackVerordnungGruppeItem>();

            Dictionary<string, InhaltsstoffItem> inhaltsstoffCache = [];
            List<VerpackVerordnungGruppeItem> res = [];

            // Rows with the same Artikelnummer and AuspraegungID form one group. Rows (A,1,X),
            // (A,1,Y) and (B,0,X) give 'A::1' with X and Y and 'B::0' with X, and X is fetched
            // only once.
            foreach (var item in items.GroupBy(i => (i.Artikelnummer, i.AuspraegungID)))
            {
                var gruppe = $"{item.Key.Artikelnummer}::{item.Key.AuspraegungID}";
                VerpackVerordnungGruppeItem gruppeItem = new()
                {
                    Mandant = mandant.Id,
                    Gruppe = gruppe,
                    Bezeichnung = gruppe,
                    Aktiv = true
                };
                
                // The single article entry spans the earliest GueltigVon and latest GueltigBis of
                // the group's rows and takes their smallest Vererbung, while each Inhaltsstoff
                // entry keeps its own validity.
                gruppeItem.Artikel.Add(new VerpackVerordnungGruppeArtikelItem
                {
                    Parent = gruppeItem,
                    Mandant = mandant.Id,
                    Gruppe = gruppe,
                    Artikelnummer = item.Key.Artikelnummer,
                    AuspraegungID = item.Key.AuspraegungID,
                    GueltigVon = item.Min(g => g.GueltigVon),
                    GueltigBis = item.Max(g => g.GueltigBis),
                    Vererbung = item.Min(g => g.Vererbung)
                });

                foreach (var sub in item)
                {
                    // A null result from InhaltsstoffData.Get is cached as well, so it is not
                    // fetched again.
                    if (!inhaltsstoffCache.TryGetValue(sub.Inhaltsstoff, out var inhaltsstoff))
                    {
                        inhaltsstoff = InhaltsstoffData.Get(mandant, sub.Inhaltsstoff, true);
                        inhaltsstoffCache[sub.Inhaltsstoff] = inhaltsstoff;
                    }

                    gruppeItem.Inhaltsstoffe.Add(new VerpackVerordnungGruppeInhaltsstoffItem
                    {
                        Parent = gruppeItem,
                        Mandant = sub.Mandant,
                        Gruppe = gruppe,
                        ID = sub.ID,
                        Inhaltsstoff = sub.Inhaltsstoff,
                        InhaltsstoffItem = inhaltsstoff,
                        GueltigVon = sub.GueltigVon,
                        GueltigBis = sub.GueltigBis,
                        MengeInGramm = sub.MengeInGramm.GetValueOrDefault()
                    });
                }

                res.Add(gruppeItem);
            }

            return res;
        }
    }
}
