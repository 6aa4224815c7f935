/*
 * Defines three short-backed enums and two routines that copy a discount list into per-customer
 * special discounts and a price list into per-customer special prices. Both routines take the same
 * path. They validate the input, then load the list header and its article rows and turn the
 * header's validity dates into calendar weeks. Next they load the customer accounts in the given
 * Kto range and the special records already stored. For each account and article pair they update
 * the matching record or build a new one, then write everything with a single Save call on the
 * device's real connection and transaction. Any exception is logged through TraceLog and not
 * rethrown, so callers get no result or error signal.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.ErwKundLiefPflege.ErwPreiserfassung;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using static System.String;
using Resources = belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.Properties.Resources;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung
{
    /// <summary>
    /// Every nested enum is backed by short and gives its two members the explicit values 0 and 1.
    /// </summary>
    public class abaEnum
    {
        public enum StandardPreisBeachten : short
        {
            StandardPreisBeachten = 0,
            StandardPreisNichtBeachten = 1
        }

        public enum BasisDatumErmittlungPreis : short
        {
            Lieferdatum = 0,
            Belegdatum = 1
        }
        
        public enum EingabePreis : short
        {
            Kunde = 0,
            Preisliste = 1
        }
    }


    public static class RabattlistenFunctions
    {
        /// <summary>
        /// Upserts one special discount for each customer account between kundeVon and kundeBis and
        /// each article row of the discount list; for example 3 accounts and 4 article rows yield
        /// 12 items handed to Save, matched ones updated and the rest new.
        /// </summary>
        public static void UebernahmePreislisteInSonderrabatte(Mandant mandant, int rabattlisteId, string kundeVon,
            string kundeBis)
        {
            // Validation failures are thrown inside this try as well, so they end up logged by the
            // catch below rather than reaching the caller.
            try
            {
                // A zero id is treated as "no list given" and rejected with an
                // ArgumentNullException even though the parameter is an int.
                if (rabattlisteId == 0)
                    throw new ArgumentNullException(nameof(rabattlisteId), "Es wurde keine Preisliste angegeben!");
                if (IsNullOrWhiteSpace(kundeVon))
                    throw new ArgumentNullException(nameof(kundeVon), "Es wurde kein Kunde-Von angegeben!");
                if (IsNullOrWhiteSpace(kundeBis))
                    throw new ArgumentNullException(nameof(kundeBis), "Es wurde kein Kunde-Bis angegeben!");

                var rabattlisteItem = mandant.MainDevice.Entities.Rabattlisten.GetItem(mandant.Id, rabattlisteId, true);
                var rabattlistenArtikel =
                    mandant.MainDevice.Entities.RabattlistenArtikel.GetListByRabattlisten(mandant.Id, rabattlisteId, true);

                // The weeks stay null when a validity date is not valid, and that null then takes
                // part in the match below, so a stored null week only matches a list whose date is
                // also invalid.
                int? kalenderwocheVon = null;
                int? kalenderwocheBis = null;
                // The week number follows DIN 1355 numbering and is stored as the int that ToInt32
                // yields.
                if (DateTimeHelper.IsValidDate(rabattlisteItem.GueltigVonValue))
                    kalenderwocheVon = CalendarWeekDIN1355.FromDate(rabattlisteItem.GueltigVonValue).ToInt32;
                if (DateTimeHelper.IsValidDate(rabattlisteItem.GueltigBisValue))
                    kalenderwocheBis = CalendarWeekDIN1355.FromDate(rabattlisteItem.GueltigBisValue).ToInt32;

                var kundenParameter = new QueryParameterList();
                kundenParameter.AddClauseParameter("Mandant", mandant.Id);
                // The Between clause takes kundeVon as its first value; the next line looks up
                // this same Kto parameter and sets Value2 to kundeBis as the upper bound, so both
                // steps must run before the query.
                kundenParameter.AddClauseParameter("Kto", kundeVon, ClauseParameterComparisonType.Between);
                kundenParameter.ClauseParameters.FirstOrDefault(p => p.FieldName == "Kto").Value2 = kundeBis;
                // A null result and an empty result both end in a logged exception, so no account
                // range without customers ever reaches Save.
                var ktoList = mandant.MainDevice.Entities.Kontokorrent.GetList(kundenParameter) ??
                              throw new ArgumentNullException("ktoList", "");
                if (ktoList.Count == 0)
                    throw new ArgumentNullException("ktoList", "");
               
                // Existing special discounts for this list and account range are read once, inside
                // the same transaction used for saving, and then searched in memory for each
                // account and article pair.
                var sonderrabatte = SonderrabatteData.Get(mandant.MainDevice.RealConnection(),
                        mandant.MainDevice.RealTransaction(), mandant.Id, rabattlisteId, kundeVon, kundeBis)
                    .ToList();
                
                var itemsToAdd = new List<SonderrabatteItem>();

                foreach (var kto in ktoList.Select(p => p.Kto))
                {
                    foreach (var rabattlistenArtikelItem in rabattlistenArtikel)
                    {
                        // The match key is article, variant, account, both calendar weeks, both
                        // validity dates and the quantity threshold; a difference in any of them
                        // creates a new record instead of updating one.
                        var existingRabatt = sonderrabatte.Find(p =>
                            p.Artikelnummer == rabattlistenArtikelItem.Artikelnummer &&
                            p.AuspraegungID == rabattlistenArtikelItem.AuspraegungID &&
                            p.Kto == kto &&
                            p.KalenderwocheVon == kalenderwocheVon &&
                            p.KalenderwocheBis == kalenderwocheBis &&
                            p.DatumVon == rabattlisteItem.GueltigVon &&
                            p.DatumBis == rabattlisteItem.GueltigBis &&
                            p.AbMengeBasis == rabattlistenArtikelItem.AbMenge);
                        if (existingRabatt != null)
                        {
                            // On a match only the discount rate is refreshed; the record keeps its
                            // ID, so Save writes over the stored row.
                            existingRabatt.Rabatt = rabattlistenArtikelItem.Rabattsatz;
                            itemsToAdd.Add(existingRabatt);
                        }
                        else
                        {
                            // Each new record draws its own ID from GetTan for the
                            // special-discount table in Immediately mode, one call per created
                            // item.
                            var newItem = new SonderrabatteItem
                            {
                                Mandant = mandant.Id,
                                ID = mandant.MainDevice.GetTan("abaErwPreiserfassungSonderrabatte", mandant.Id,
                                    (short) GenericDevice.TanMode.Immediately),
                                Kto = kto,
                                Artikelnummer = rabattlistenArtikelItem.ArtikelnummerValue,
                                AuspraegungID = rabattlistenArtikelItem.AuspraegungIDValue,
                                PreislisteID = rabattlisteId,
                                DatumVon = rabattlisteItem.GueltigVonValue,
                                DatumBis = rabattlisteItem.GueltigBisValue,
                                KalenderwocheVon = kalenderwocheVon,
                                KalenderwocheBis = kalenderwocheBis,
                                AbMengeBasis = rabattlistenArtikelItem.AbMengeValue,
                                Rabatt = rabattlistenArtikelItem.RabattsatzValue
                            };
                            itemsToAdd.Add(newItem);
                        }
                    }
                }


                // Updated and new items go to the database together in this one call; an exception
                // raised earlier in the loops means nothing is saved.
                SonderrabatteData.Save(mandant.MainDevice.RealConnection(),
                    mandant.MainDevice.RealTransaction(), itemsToAdd);
            }
            catch (Exception ex)
            {
                // The exception is only logged; the method returns normally whether or not
                // anything was written.
                TraceLog.LogException(ex);
            }
        }
    }

    public static class PreislistenFunctions
    {
        /// <summary>
        /// Same flow as the discount transfer, but it fills special prices from a price list,
        /// copying the list's unit price into each customer record.
        /// </summary>
        public static void UebernahmePreislisteInSonderpreise(Mandant mandant, int preislisteId, string kundeVon,
            string kundeBis)
        {
            try
            {
                if (preislisteId == 0)
                    throw new ArgumentNullException(nameof(preislisteId), "Es wurde keine Preisliste angegeben!");
                if (IsNullOrWhiteSpace(kundeVon))
                    throw new ArgumentNullException(nameof(kundeVon), "Es wurde kein Kunde-Von angegeben!");
                if (IsNullOrWhiteSpace(kundeBis))
                    throw new ArgumentNullException(nameof(kundeBis), "Es wurde kein Kunde-Bis angegeben!");
                
                var preislisteItem = mandant.MainDevice.Entities.Preislisten.GetItem(mandant.Id, preislisteId, true);
                int? kalenderwocheVon = null;
                int? kalenderwocheBis = null;
                if (DateTimeHelper.IsValidDate(preislisteItem.GueltigVonValue))
                    kalenderwocheVon = CalendarWeekDIN1355.FromDate(preislisteItem.GueltigVonValue).ToInt32;
                if (DateTimeHelper.IsValidDate(preislisteItem.GueltigBisValue))
                    kalenderwocheBis = CalendarWeekDIN1355.FromDate(preislisteItem.GueltigBisValue).ToInt32;
                // The article rows supply article number, variant, quantity threshold and unit
                // price for every record built below.
                var artikelPreislistenRows =
                    mandant.MainDevice.Entities.PreislistenArtikel.GetListByPreislisten(mandant.Id, preislisteId, true);
         
                var kundenParameter = new QueryParameterList();
                kundenParameter.AddClauseParameter("Mandant", mandant.Id);
                kundenParameter.AddClauseParameter("Kto", kundeVon, ClauseParameterComparisonType.Between);
                kundenParameter.ClauseParameters.FirstOrDefault(p => p.FieldName == "Kto").Value2 = kundeBis;
                var ktoList = mandant.MainDevice.Entities.Kontokorrent.GetList(kundenParameter) ??
                              throw new ArgumentNullException("ktoList", "");
                if (ktoList.Count == 0)
                    throw new ArgumentNullException("ktoList", "");
               
                var existingSonderPreise = SonderpreiseData.Get(mandant.MainDevice.RealConnection(), 
                    mandant.MainDevice.RealTransaction(), mandant.Id, preislisteId, kundeVon, kundeBis).ToList();
                var itemsToAdd = new List<SonderpreiseItem>();

                foreach (var kto in ktoList.Select(p => p.Kto))
                {
                    foreach (var preislistenArtikelItem in artikelPreislistenRows)
                    {
                       // Matching uses the same key as the discount transfer; a record is updated
                       // only when article, variant, account, weeks, dates and quantity threshold
                       // are all equal.
                       var existingSonderpreis = existingSonderPreise.Find(p =>
                            p.Artikelnummer == preislistenArtikelItem.ArtikelnummerValue &&
                            p.AuspraegungID == preislistenArtikelItem.AuspraegungIDValue &&
                            p.Kto == kto &&
                            p.KalenderwocheVon == kalenderwocheVon &&
                            p.KalenderwocheBis == kalenderwocheBis &&
                            p.DatumVon == preislisteItem.GueltigVonValue &&
                            p.DatumBis == preislisteItem.GueltigBisValue &&
                            p.AbMengeBasis == preislistenArtikelItem.AbMengeValue);
                    
                        if (existingSonderpreis != null)
                        {
                            // Both the unit price and the list price field are set to the list's
                            // current price, so any earlier customer-specific price in this record
                            // is overwritten.
                            existingSonderpreis.Einzelpreis =
                                preislistenArtikelItem.Einzelpreis;
                            existingSonderpreis.EinzelpreisListe = preislistenArtikelItem.Einzelpreis;
                            itemsToAdd.Add(existingSonderpreis);
                        }
                        else
                        {
                            var newItem = new SonderpreiseItem
                            {
                                Mandant = mandant.Id,
                                ID = mandant.MainDevice.GetTan("abaErwPreiserfassungSonderpreise",
                                    mandant.Id, (short) GenericDevice.TanMode.Immediately),
                                Kto = kto, 
                                Artikelnummer = preislistenArtikelItem.ArtikelnummerValue,
                                AuspraegungID = preislistenArtikelItem.AuspraegungIDValue,
                                PreislisteID =  preislistenArtikelItem.ListeIDValue,
                                DatumVon = preislisteItem.GueltigVonValue,
                                DatumBis = preislisteItem.GueltigBisValue,
                                KalenderwocheVon = kalenderwocheVon,
                                KalenderwocheBis = kalenderwocheBis,
                                AbMengeBasis = preislistenArtikelItem.AbMengeValue,
                                Einzelpreis = preislistenArtikelItem.EinzelpreisValue,
                                EinzelpreisListe = preislistenArtikelItem.EinzelpreisValue
                            };

                            itemsToAdd.Add(newItem);
                        }
                    }
                }
                
                // All updated and new special prices are saved in one call within the device's
                // current transaction.
                SonderpreiseData.Save(mandant.MainDevice.RealConnection(),
                    mandant.MainDevice.RealTransaction(), itemsToAdd);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
    }
}
