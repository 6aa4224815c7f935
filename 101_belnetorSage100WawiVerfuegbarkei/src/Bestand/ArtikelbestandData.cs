/*
 * Builds a day-by-day stock time line for one article variant from SQL queries. GetDispoVerlauf
 * gathers dated effects (LastWirkung) from a dispo table function, optional delivery-date anchor
 * rows and open pre-order positions, summed per day. GetLagerbestand turns current usable
 * warehouse stock into date-ordered rows with a cumulative AvailableBestand. GetSicherheitsbestand
 * yields one row for today carrying the negated safety stock. PrepareArtikelbestand joins the
 * three into a list where each day's AvailableBestand is stock plus every effect up to that day,
 * floored at zero.
 */
using Renlarex.Core.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using belnetor.Shared.Data.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    /// <summary>
    /// Holds no fields, so each result depends only on the arguments and the database.
    /// </summary>
    public class ArtikelbestandData : IArtikelbestandData
    {

        public ArtikelBestandCollection GetDispoVerlauf(Mandant mandant, ArtikelStructure artikelStructure, int? ignoreBelIdRefBeleg, string standort = null)
        {
            //Datum bestimmen
            var lieferterminVorbestellung = GetLieferterminVorbestellung(mandant, artikelStructure.ArtikelItem, artikelStructure.AuspraegungId, ignoreBelIdRefBeleg);

            // The property names bind to the @ placeholders in both SQL strings, so renaming a
            // property breaks the query; a null ignoreBelIdRefBeleg goes in as 0.
            var parameters = new
            {
                Mandant = mandant.Id,
                AuspraegungID = artikelStructure.AuspraegungId,
                refBelID = ignoreBelIdRefBeleg ?? 0,
                lieferterminVorbestellung,
                liefertermin = artikelStructure.Liefertermin,
                Artikelnummer = artikelStructure.ArtikelItem.Artikelnummer
            };
            // Sets day-month-year as the reading order for date strings in this batch.
            var sqlAufPos = "SET DATEFORMAT dmy;";
            sqlAufPos += "with dispo as";
            sqlAufPos += " (";
            sqlAufPos += $" SELECT Mandant, Artikelnummer";
            sqlAufPos += ", AuspraegungID";
            //Summe
            sqlAufPos += ", SUM(Menge) AS LastWirkung";
            //Optional Karenztage Artikel + Transportzeit
            sqlAufPos += ", dbo.abaAddWorkingDays(Mandant, LieferterminMitKarenztage, Transportzeit) AS Datum";
            sqlAufPos += " FROM abaFncVerfuegbarkeitDispoArtikel(@Mandant, @Artikelnummer, @AuspraegungID)";
            sqlAufPos += $" GROUP BY Mandant, Artikelnummer, AuspraegungID, dbo.abaAddWorkingDays(Mandant, LieferterminMitKarenztage, Transportzeit)";

            // With a requested delivery date, zero-effect rows are added so the time line has
            // entries on key dates without changing any sum. Example: ProductionDays 3 and
            // resources with 2 and 5 give rows at the requested date, today+3 and today+8.
            if (artikelStructure.Liefertermin.HasValue)
            {
                sqlAufPos += $" union";
                // Style 104 makes convert read the value as dd.mm.yyyy.
                sqlAufPos += " select @Mandant as Mandant, @Artikelnummer as Artikelnummer, @AuspraegungID as AuspraegungID, 0 LastWirkung, convert(datetime, @liefertermin, 104) Datum";
                var appDate = DateFunctions.AppDate;
                if (appDate.IsValidDate())
                {
                    var liefertermin = appDate.AddDays(artikelStructure.ProductionDays);
                    sqlAufPos += $" union";
                    sqlAufPos += $" select @Mandant as Mandant, @Artikelnummer as Artikelnummer, @AuspraegungID as AuspraegungID, 0 LastWirkung, convert(datetime, '{ConversionHelper.ToString(liefertermin.Date)}', 104) Datum";
                    //Auf der dispo der RessPos, noch zusätzlich Vorlaufzeit der Vorgängerressourcen draufrechnen
                    var maxRessPosVorlauf = 0;
                    // Max throws on an empty sequence, so the extra lead time stays 0 without
                    // resources; the third row then equals the second and merges with it in the
                    // outer GROUP BY.
                    if (artikelStructure.Ressourcen.Count > 0)
                        maxRessPosVorlauf = artikelStructure.Ressourcen.Max(x => x.ProductionDays);
                    var sum = artikelStructure.ProductionDays + maxRessPosVorlauf;
                    liefertermin = appDate.AddDays(sum);
                    sqlAufPos += $" union";
                    sqlAufPos += $" select @Mandant as Mandant, @Artikelnummer as Artikelnummer, @AuspraegungID as AuspraegungID, 0 LastWirkung, convert(datetime, '{ConversionHelper.ToString(liefertermin.Date)}', 104) Datum";
                }
            }
            // The outer select sums again per date, so anchor rows and dispo rows on the same date
            // become one row.
            sqlAufPos += "  )";
            sqlAufPos += " select Mandant, Artikelnummer, AuspraegungID, datum, sum(LastWirkung) as LastWirkung from dispo GROUP BY Mandant, Artikelnummer, AuspraegungID, datum";
            sqlAufPos += " ORDER BY Datum";
            var artBestandPos = mandant.MainDevice.Query<Artikelbestand>(sqlAufPos, parameters).ToList();

            //Dispo aus KHKVKBelegPositionen (nur Vorbestellung)
            var sqlVorbestellung = "SET DATEFORMAT dmy;";
            // Pre-orders are open sales document positions whose document type has the flag set to
            // -1. They are summed and negated so they lower stock, and are all dated now through
            // GetDate().
            sqlVorbestellung += $" SELECT KHKVKBelegePositionen.Artikelnummer";
            sqlVorbestellung += ", KHKVKBelegePositionen.AuspraegungID";
            sqlVorbestellung += ", SUM(KHKVKBelegePositionen.MengeBasis) * -1 AS Lastwirkung";
            sqlVorbestellung += ", GetDate() AS Datum";
            sqlVorbestellung += " FROM KHKVKBelegePositionen WITH (ReadUnCommitted)";
            sqlVorbestellung += "  INNER JOIN KHKVKBelege WITH (ReadUnCommitted)";
            sqlVorbestellung += "   ON KHKVKBelege.Mandant = KHKVKBelegePositionen.Mandant";
            sqlVorbestellung += "   AND KHKVKBelege.BelID = KHKVKBelegePositionen.BelID";
            sqlVorbestellung += "  INNER JOIN KHKVKBelegarten WITH (ReadUnCommitted)";
            sqlVorbestellung += "   ON KHKVKBelegarten.Kennzeichen = KHKVKBelege.Belegkennzeichen";
            sqlVorbestellung += "  INNER JOIN KHKVKVorgaenge WITH (ReadUnCommitted)";
            sqlVorbestellung += "   ON KHKVKVorgaenge.Mandant = KHKVKBelege.Mandant";
            sqlVorbestellung += "   AND KHKVKVorgaenge.VorID = KHKVKBelege.VorID";
            sqlVorbestellung += "  INNER JOIN KHKVKVorgaengePositionen WITH (ReadUnCommitted)";
            sqlVorbestellung += "   ON KHKVKVorgaengePositionen.Mandant = KHKVKBelegePositionen.Mandant";
            sqlVorbestellung += "   AND KHKVKVorgaengePositionen.VorPosID = KHKVKBelegePositionen.VorPosID";
            //Nur Belegkennzeichen, die für Vorbestellung verwendet werden
            sqlVorbestellung += " WHERE KHKVKBelegarten.USER_VerfuegbarkeitVorbestellt = -1";

            sqlVorbestellung += "  AND KHKVKBelege.Mandant = @Mandant";
            sqlVorbestellung += "  AND KHKVKBelegePositionen.Artikelnummer = @Artikelnummer";
            sqlVorbestellung += "  AND KHKVKBelegePositionen.AuspraegungID = @AuspraegungID";
            sqlVorbestellung += "  AND KHKVKVorgaenge.GGErfuellt = 0";
            sqlVorbestellung += "  AND KHKVKVorgaengePositionen.GGErfuellt = 0";
            // Leaves out the reference document itself, and through NOT EXISTS any document that
            // another document of the Mandant points to via ReferenzBelID.
            sqlVorbestellung += "  AND KHKVKBelegePositionen.BelID != @RefBelID";
            sqlVorbestellung += "  AND NOT EXISTS (SELECT 1 FROM KHKVKBelege ref WITH (ReadUnCommitted)";
            sqlVorbestellung += "   WHERE ref.Mandant = KHKVKBelege.Mandant";
            sqlVorbestellung += "   AND ref.ReferenzBelID = KHKVKBelege.BelID)";
            // With a reference document and a valid date, only pre-orders due no later than that
            // document's earliest delivery date for this variant are counted.
            if ((ignoreBelIdRefBeleg ?? 0) != 0 && lieferterminVorbestellung.IsValidDate())
                sqlVorbestellung += "  AND KHKVKBelegePositionen.Liefertermin <= @lieferterminVorbestellung";
            sqlVorbestellung += " GROUP BY KHKVKBelegePositionen.Artikelnummer";
            sqlVorbestellung += ", KHKVKBelegePositionen.AuspraegungID";

            var artBestandVorbestellung = mandant.MainDevice.Query<Artikelbestand>(sqlVorbestellung, parameters).ToList();
            artBestandPos.AddRange(artBestandVorbestellung);

            // Grouping on Datum.Date drops the time of day from GetDate(), so pre-orders merge
            // with today's dispo row. Example: dispo -5 and pre-orders -2 on the same day give one
            // row with -7.
            var groupBy = from a in artBestandPos
                          group a by new
                          {
                              a.Artikelnummer,
                              a.AuspraegungId,
                              a.Datum.Date
                          } into b
                          orderby b.Key.Date
                          select new
                          {
                              b.Key.Artikelnummer,
                              b.Key.AuspraegungId,
                              b.Key.Date,
                              LastWirkung = b.Sum(x => x.LastWirkung)
                          };
            var artBestand = new ArtikelBestandCollection();
            groupBy.ForEach((a) => artBestand.Add(new Artikelbestand
            {
                Artikelnummer = a.Artikelnummer,
                AuspraegungId = a.AuspraegungId,
                Datum = a.Date,
                LastWirkung = a.LastWirkung
            }));
            return artBestand;
        }

        /// <summary>
        /// Returns the earliest Liefertermin of this variant's positions in the given document.
        /// Returns MinValue when no id is given; FirstOrDefault also yields MinValue when no
        /// position matches.
        /// </summary>
        private DateTime GetLieferterminVorbestellung(Mandant mandant, ArtikelItem artikelItem, int auspraegungId, int? ignoreBelIdRefBeleg)
        {
            if ((ignoreBelIdRefBeleg ?? 0) == 0)
                return DateTime.MinValue;

            var sqlAufPos = "SET DATEFORMAT dmy; ";
            sqlAufPos += " select top 1 Liefertermin from KHKVKBelegePositionen with (readuncommitted) " +
                         $" where Mandant = @manId and Artikelnummer = {artikelItem.Artikelnummer.ToSqlString()} and AuspraegungID = @auspraegungId and BelID = @BelId order by Liefertermin";
            var artBestandPos = mandant.MainDevice.Query<DateTime>(sqlAufPos, new
            {
                manId = mandant.Id,
                auspraegungId,
                BelId = ignoreBelIdRefBeleg ?? 0,
            });
            return artBestandPos.FirstOrDefault();
        }

        /// <summary>
        /// Current stock is summed per transport-time group over usable locations. The query shape
        /// depends on whether BitOperations.IsTrue(Chargenpflicht, 2) holds: batch quantities are
        /// summed then, plain stock otherwise.
        /// </summary>
        public ArtikelBestandCollection GetLagerbestand(Mandant mandant, ArtikelStructure artikelStructure, bool ocDate, string kunde, string standort)
        {
            //aktueller Bestand 
            var sqlAufPos = "SET DATEFORMAT dmy; ";
            // Plain stock is multiplied by UmrechnungsFaktorLME; a null or 0 factor counts as 1.
            sqlAufPos += BitOperations.IsTrue((int)artikelStructure.ArtikelItem.Chargenpflicht.GetValueOrDefault(), 2) ? "select sum(bch.Menge) AvailableBestand" : $"select sum(b.bestand) * CASE ISNULL(a.UmrechnungsFaktorLME, 0) WHEN 0 THEN 1 ELSE a.UmrechnungsFaktorLME END AvailableBestand";
            sqlAufPos += ", b.Artikelnummer, b.AuspraegungId";
            sqlAufPos += $", dbo.abaAddWorkingDays(b.Mandant";
            // With ocDate the start date is the earliest USER_OCDate if it lies in the future,
            // otherwise now; null OC dates count as now inside MIN.
            sqlAufPos += ocDate ? @", CASE WHEN MIN(ISNULL(a.USER_OCDate, GetDate())) > GetDate() THEN MIN(a.USER_OCDate) ELSE GetDate() END" : @", GetDate()";
            sqlAufPos += ", ISNULL(lo.USER_VerfuegbarkeitTransportzeit , 0)";
            sqlAufPos += "  ) AS Datum";
            //in Chargenbestand
            sqlAufPos += " from ELBELORLagerplatzbestaende b with (readuncommitted)";

            if (BitOperations.IsTrue((int)artikelStructure.ArtikelItem.Chargenpflicht.GetValueOrDefault(), 2))
            {
                sqlAufPos += " inner join ELBELORLagerplatzbestaendeChargen bch  with (readuncommitted)";
                sqlAufPos += "  on b.Mandant = bch.Mandant";
                sqlAufPos += "  and b.BestandsID = bch.BestandsID";

                sqlAufPos += " inner join ELBELORChargen with (readuncommitted)";
                sqlAufPos += "  on b.Mandant = ELBELORChargen.Mandant";
                sqlAufPos += "  and b.Artikelnummer = ELBELORChargen.Artikel";
                sqlAufPos += "  and bch.Charge = ELBELORChargen.Charge";
            }
            sqlAufPos += " inner join ELBELORArtikel a  with (readuncommitted)";
            sqlAufPos += "  on b.Mandant = a.Mandant";
            sqlAufPos += "  and b.Artikelnummer = a.Artikelnummer";
            sqlAufPos += " inner join ELBELORLagerplaetze lp  with (readuncommitted)";
            sqlAufPos += "  on b.Mandant = lp.Mandant";
            sqlAufPos += "  and b.PlatzID = lp.PlatzID";
            sqlAufPos += " inner join ELBELORLagerorte lo  with (readuncommitted)";
            sqlAufPos += "  on lp.Mandant = lo.Mandant";
            sqlAufPos += "  and lp.Lagerkennung = lo.Lagerkennung";

            sqlAufPos += $" where b.Mandant = @manId and b.Artikelnummer = {artikelStructure.ArtikelItem.Artikelnummer.ToSqlString()} and b.AuspraegungId = @auspraegungId";
            // Counts only stock on unlocked places in locations that are not blocking stores and
            // whose availability flag is -1.
            sqlAufPos += "  and ISNULL(lp.IstGesperrt, 0) = 0  and ISNULL(lo.IstSperrlager, 0) = 0 and ISNULL(lo.USER_BeruecksichtigungInVerfuegbarkeit, 0) = -1";

            // The batch release filter is added only when the column exists, so the query still
            // runs on databases without it.
            if (BitOperations.IsTrue((int)artikelStructure.ArtikelItem.Chargenpflicht.GetValueOrDefault(), 2)
                 && mandant.MainDevice.RealConnection().ColumnExists(mandant.MainDevice.RealTransaction(), "ELBELORChargen", "abaFreigabeStatus"))
            {
                // A null batch status counts as 2. A setting value that matches no case adds no
                // status filter, so all batches count.
                var freigabeStatusIndex = (Enums.AnzeigeFreigabeStatusCharge)MandantPropertyManager.GetShortValue(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, 250209301, (short)0);
                switch (freigabeStatusIndex)
                {
                    case Enums.AnzeigeFreigabeStatusCharge.AlleChargen:
                        sqlAufPos += "  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (1, 2, 3, 4)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.Freigegeben:
                        sqlAufPos += "  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (3)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.FreigegebenUndUngeprueft:
                        sqlAufPos += "  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (2, 3)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.FreigegebenUndSonderfreigabe:
                        sqlAufPos += "  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (3, 4)";
                        break;
                    case Enums.AnzeigeFreigabeStatusCharge.FreigegebenUndSonderfreigabeUndUngeprueft:
                        sqlAufPos += "  AND ISNULL(ELBELORChargen.abaFreigabeStatus, 2) IN (2, 3, 4)";
                        break;
                }

                var chargenVorgabe = MandantPropertyManager.GetBoolValue(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, 250204124, false);
                // The customer-specific batch clause is appended only when the setting is on and a
                // customer is given.
                if (chargenVorgabe && !String.IsNullOrWhiteSpace(kunde))
                    sqlAufPos += ChargenBestandData.ChargenKundenAnalysenSelectClause(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, artikelStructure.ArtikelItem, artikelStructure.AuspraegungId, kunde);
            }

            // Transport time is part of the grouping, so locations with different transport times
            // give separate rows with different dates. Ordering by date lets the loop below
            // accumulate from the earliest.
            sqlAufPos += " group by b.Mandant, b.Artikelnummer, b.AuspraegungID, a.UmrechnungsFaktorLME, ISNULL(lo.USER_VerfuegbarkeitTransportzeit , 0)";
            sqlAufPos += " order by Datum";
            //Daten holen
            var parameters = new
            {
                manId = mandant.Id,
                auspraegungId = artikelStructure.AuspraegungId,
                kunde,
                standort
            };
            var dispoVerlauf = mandant.MainDevice.Query<Artikelbestand>(sqlAufPos,
                parameters);
            //Erste Wirkung im Bestand reinziehen
            var res = new ArtikelBestandCollection();
            foreach (var b in dispoVerlauf)
            {
                var bestand = new Artikelbestand
                {
                    Artikelnummer = b.Artikelnummer,
                    AuspraegungId = b.AuspraegungId,
                    Datum = b.Datum.Date
                };
                // Running total: each row's AvailableBestand adds the running total of the row
                // added before it. Example: rows of 10 and 5 give 10 and 15.
                var value = res.Skip(res.Count - 1).Sum(a => a.AvailableBestand);
                // LastWirkungBestand is set only when an earlier row left a positive total.
                // Example: rows 10 then 5 leave the first row unset and give the second 5.
                if (value > 0) bestand.LastWirkungBestand = b.AvailableBestand;
                bestand.AvailableBestand = value + b.AvailableBestand;
                bestand.AvailableBestandLoaded = bestand.AvailableBestand;
                // Stock rows carry no effect of their own; effects come from the dispo and safety
                // stock rows.
                bestand.LastWirkung = 0;
                res.Add(bestand);
            }
            return res;
        }

        public ArtikelBestandCollection GetSicherheitsbestand(Mandant mandant, ArtikelStructure artikelStructure, string kunde, string belegkennzeichen, int? ignoreBelIdRefBeleg, string standort)
        {
            var sicherheitsbestand = Sicherheitsbestand.SicherheitsbestandData.Get(mandant, artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId, kunde, belegkennzeichen, standort).ToList();

            // For a reference document, the Bestand that GetKundeSicherheitsbestand returns for
            // its Belegkennzeichen is subtracted from the first entry whose Kto equals kunde or is
            // blank and whose Kennzeichen matches. Example: 20 minus 5 leaves 15.
            if ((ignoreBelIdRefBeleg ?? 0) > 0)
            {
                var sqlsicherheitsbestand = "select Belegkennzeichen from KHKVKBelege with (readuncommitted) where Mandant = @Mandant and BelId = @belId";
                var kennzeichen = mandant.MainDevice.QueryFirstOrDefault<string>(sqlsicherheitsbestand, new { Mandant = mandant.Id, belId = ignoreBelIdRefBeleg });
                var existSicherheitsbestand = Sicherheitsbestand.SicherheitsbestandData.GetKundeSicherheitsbestand(mandant, artikelStructure.ArtikelItem.Artikelnummer, artikelStructure.AuspraegungId, kunde, kennzeichen, standort);
                if (existSicherheitsbestand != null && sicherheitsbestand != null)
                {
                    var sicherUpdate = sicherheitsbestand.FirstOrDefault(s => (s.Kto == kunde || String.IsNullOrWhiteSpace(s.Kto)) && s.Kennzeichen == kennzeichen);
                    if (sicherUpdate != null)
                        sicherUpdate.Bestand = sicherUpdate.Bestand - existSicherheitsbestand.Bestand;
                }
            }

            if (sicherheitsbestand == null)
                return new ArtikelBestandCollection();

            // Returns a single row dated today with the negated total, where a null Bestand counts
            // as 0. Example: entries 15 and 10 give LastWirkung -25.
            var res = new ArtikelBestandCollection
            {
                new Artikelbestand
                {
                    Artikelnummer = artikelStructure.ArtikelItem.Artikelnummer,
                    AuspraegungId = artikelStructure.AuspraegungId,
                    Datum = DateTime.Now.Date,
                    LastWirkung = sicherheitsbestand.Sum(s => (s.Bestand ?? 0) * -1)
                }
            };
            return res;
        }

        public ArtikelBestandCollection PrepareArtikelbestand(ArtikelBestandCollection dispoVerlauf, ArtikelBestandCollection lagerbestand, ArtikelBestandCollection sicherheitsbestand)
        {
            ArtikelBestandCollection list = dispoVerlauf.Clone();

            list.Merge(sicherheitsbestand);

            // Stock rows whose CollectionKey is not yet in the list are added with zero stock,
            // only to add their dates; the stock values are applied from lagerbestand in the loop
            // below.
            foreach (var lb in lagerbestand.Where(x => !list.Contains(x.CollectionKey)))
            {
                var clone = lb.Clone();
                clone.AvailableBestand = 0;
                clone.AvailableBestandLoaded = 0;
                list.Add(clone);
            }

            if (list.Count <= 0)
                return new ArtikelBestandCollection();

            var cBestand = list.OrderBy(x => x.Datum.Date).ToList();
            foreach (var item in cBestand)
            {
                decimal lastWirkung = 0;
                // LastOrDefault takes the latest stock row dated on or before this day, relying on
                // lagerbestand being in date order as GetLagerbestand's ORDER BY returns it.
                var b = lagerbestand.LastOrDefault(x => x.Datum <= item.Datum.Date);
                // Effects are summed from the start of the list for every item rather than carried
                // over, so the zero floor on one day does not affect the next.
                var wirkungen = cBestand.Where(x => x.Datum <= item.Datum.Date);
                if (wirkungen != null)
                    lastWirkung = wirkungen.Sum(x => x.LastWirkung);
                // Without an earlier stock row, the item's own AvailableBestand is the base.
                // Example: stock 10 and effects -4 today, +6 later, -15 later give 6, 12, then -3
                // floored to 0.
                if (b != null) item.AvailableBestand = b.AvailableBestand;
                item.AvailableBestand += lastWirkung;
                if (item.AvailableBestand <= 0)
                    item.AvailableBestand = 0;
                item.AvailableBestandLoaded = item.AvailableBestand;
            }
            var res = new ArtikelBestandCollection();
            res.AddRange(cBestand);
            return res;
        }
    }
}
