/*
 * Builds and caches a dated stock projection for each article structure. GetBestand fills the
 * Bestaende dictionary lazily, and InitBestandsVerlauf computes each list. The list starts with an
 * item for today that holds the current available stock. For articles other than kitting,
 * disposition entries add to a running total, creating one item per distinct date. Kitting
 * articles get only today's item, with stock taken from ArtikelBestandCache.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
    using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
    using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.Tools;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class VerfuegbarkeitBestandHelper
    {
        public Mandant Mandant { get; }
        /// <summary>
        /// Cache of computed projections; keys are matched by ArtikelStructure's equality, and the
        /// public setter lets callers replace or clear the whole cache.
        /// </summary>
        public Dictionary<ArtikelStructure, List<VerfuegbarkeitBestandItem>> Bestaende { get; set; } = new Dictionary<ArtikelStructure, List<VerfuegbarkeitBestandItem>>();
        public VerfuegbarkeitBestandHelper(Mandant mandant)
        {
            Mandant = mandant;
        }
        /// <summary>
        /// The cached list instance itself is returned, so later calls for the same key see any
        /// changes a caller makes to it.
        /// </summary>
        public List<VerfuegbarkeitBestandItem> GetBestand(ArtikelStructure artikelStructure)
        {
            if (Bestaende.ContainsKey(artikelStructure)) return Bestaende[artikelStructure];

            var bestand = InitBestandsVerlauf(artikelStructure);
            Bestaende.Add(artikelStructure, bestand);
            return bestand;
        }
        private List<VerfuegbarkeitBestandItem> InitBestandsVerlauf(ArtikelStructure artikelStructure)
        {
            ArtikelbestandData abd = new ArtikelbestandData();

            // The first item is always dated today and starts at zero; it stays at zero when no
            // stock source below supplies a value.
            var bestandsverlauf = new List<VerfuegbarkeitBestandItem>
            {
                new VerfuegbarkeitBestandItem()
                {
                    Mandant = Mandant.Id,
                    ConnID = Mandant.MultiUserServiceMain.ConnectionId,
                    Artikelnummer = artikelStructure.ArtikelItem.Artikelnummer,
                    AuspraegungID = artikelStructure.AuspraegungId,
                    Lieferdatum = DateTime.Now.Date,
                    Bestand = 0,
                    Menge = 0
                }
            };
            decimal bestand = 0;
            if (artikelStructure.StuecklistenTyp != Stuecklistentyp.KITTING)
            {
                // The rows are a running total by transport time, so the last row holds the stock of
                // all storage locations returned for the article.
                bestand = abd.GetLagerbestand(Mandant, artikelStructure, false, null, null).Select(a => a.AvailableBestand).LastOrDefault();
                bestandsverlauf[0].Bestand = bestand;

                var dispoVerlauf = abd.GetDispoVerlauf(Mandant, artikelStructure, 0);

                foreach (var dispoItem in dispoVerlauf)
                {
                    // Running total in the order the disposition entries arrive, e.g. stock 10,
                    // then +5 and -3 give 15 and 12.
                    bestand = bestand + dispoItem.LastWirkung;
                    // Entries falling on a date that already has an item, today's included, update
                    // that item instead of adding a second one for the same day.
                    var item = bestandsverlauf.Find(a => a.Lieferdatum.GetValueOrDefault().Date == dispoItem.Datum.Date);
                    if (item != null)
                    {
                        item.Bestand = bestand;
                        item.Menge = dispoItem.LastWirkung;
                    }
                    else
                    {

                        bestandsverlauf.Add(new VerfuegbarkeitBestandItem()
                        {
                            Mandant = Mandant.Id,
                            ConnID = Mandant.MultiUserServiceMain.ConnectionId,
                            Artikelnummer = artikelStructure.ArtikelItem.Artikelnummer,
                            AuspraegungID = artikelStructure.AuspraegungId,
                            Lieferdatum = dispoItem.Datum.Date,
                            Bestand = bestand,
                            Menge = dispoItem.LastWirkung
                        });
                    }
                }
            }
            else  // Kitting
            {
                // Kitting path: no disposition entries are applied, and an empty collection leaves
                // today's stock at zero.
                ArtikelBestandCollection artikelStuecklisteBestand = new ArtikelBestandCache().GetBestand(Mandant, artikelStructure);
                if (artikelStuecklisteBestand.Count > 0)
                {
                    bestand = artikelStuecklisteBestand.FirstOrDefault().AvailableBestand;
                    bestandsverlauf[0].Bestand = artikelStuecklisteBestand.FirstOrDefault().AvailableBestand;
                }
            }

            // Sorting by date makes the list ascending even if entries are dated before today;
            // Bestand values keep the running totals from the disposition order above.
            var bestandsverlaufSortiert = bestandsverlauf.OrderBy(a => a.Lieferdatum.GetValueOrDefault()).ToList();
            return bestandsverlaufSortiert;
        }
    }
}
