/*
 * Turns disposition items for order articles into purchase framework contracts and then into
 * documents. Prepare checks each item's cycle and dates, converts its planned frame quantity into
 * the supplier's purchase unit and builds one contract with a single schedule position, tagged
 * with the item's location. Executing groups the contracts by supplier, type, article and variant
 * and has RahmenvertragManager create documents for each group. It then sets their delivery date
 * and week, inserts them and writes errors and results back to the disposition items. Prepare must
 * run first, because Executing reads the contract list and the filtered item set that Prepare
 * fills.
 */
using belnetor.Disposition;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Rahmenvertrag;
using belnetor.Sage100.Wawi.Disposition;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition
{
    public class RahmenvertragBuildEngine : BuildEngine
    {
        /// <summary>
        /// Prepare adds one contract per processed item, and nothing in this class clears the list,
        /// so a second Prepare call appends to the contracts already there.
        /// </summary>
        public List<RahmenvertragItem> Rahmenvertraege { get; private set; } = new List<RahmenvertragItem>();

        public override void Prepare(ParameterBag bag)
        {
            // This is a lazy Where over DispoItems, so each later loop in Executing runs the
            // order-article filter again over the same item objects.
            DispoItemsInProcess = DispoItems.Where(d => d.IstBestellartikel);
            foreach (DisArtikelStatistikBenutzer dispoItem in DispoItemsInProcess)
            {
                DisArtikel disArtikel = DisArtikelData.Get(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), Man.Id, dispoItem.Artikelnummer, dispoItem.AuspraegungID);
                var artikel = ArtikelData.Get(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), Man.Id, dispoItem.Artikelnummer, true);
                DisArtikelStatistik DispoItem = DisArtikelStatistikData.Get(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), Man.Id, dispoItem.Artikelnummer, dispoItem.AuspraegungID, dispoItem.Standort);


                // The checks run in this order and each one throws, so only the first problem is
                // reported. The whole Prepare stops there, and contracts built for earlier items
                // stay in Rahmenvertraege.
                if (disArtikel.BZRahmen == 0)
                {
                    throw new OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Beschaffungszyklus-Rahmen = 0 oder leer. (Artikel: {disArtikel.Artikelnummer})");
                }
                else if (!dispoItem.RahmenvertragBeginn.GetValueOrDefault().IsValidDate())
                {
                    throw new OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Rahmenvertrag-Beginn ist kein gültiges Datum. (Artikel: {dispoItem.Artikelnummer})");
                }
                else if (!dispoItem.RahmenvertragEnde.GetValueOrDefault().IsValidDate())
                {
                    throw new OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Rahmenvertrag-Ende ist kein gültiges Datum. (Artikel: {dispoItem.Artikelnummer})");
                }
                else if (!dispoItem.RahmenvertragErsterPlantermin.GetValueOrDefault().IsValidDate())
                {
                    throw new OfficeLineException($"Rahmenvertrag erstellen nicht möglich! Rahmenvertrag-Erster-Plantermin ist kein gültiges Datum. (Artikel: {dispoItem.Artikelnummer})");
                }

                DateTime? beginn = dispoItem.RahmenvertragBeginn;
                DateTime? ende = dispoItem.RahmenvertragEnde;
                // ToDateTime is applied only after the plan date has passed the validity check
                // above.
                DateTime plantermin = dispoItem.RahmenvertragErsterPlantermin.ToDateTime();
                MengenCalculator mengenVK = new MengenCalculator(artikel);
                // The supplier record is looked up by supplier account, article, client and
                // variant. Its purchase unit, conversion factor and decimal places set up the
                // calculator before the frame quantity is converted.
                var artikelLieferant = Man.MainDevice.Entities.ArtikelLieferant.GetItem(dispoItem.Lieferant, dispoItem.Artikelnummer, Man.Id, dispoItem.AuspraegungID);
                if (artikelLieferant is null)
                {
                    throw new OfficeLineException("Artikellieferant konnte nicht initializiert werden");
                }
                mengenVK.MengeVkMe = artikelLieferant.Einkaufsmengeneinheit;
                mengenVK.MengeVkUmrechnung = artikelLieferant.UmrechnungsfaktorEKValue;
                mengenVK.MengeVkNks = artikelLieferant.DezimalstellenEK.GetValueOrDefault();

                // Typ "EK" is also part of the grouping key in Executing. The unit and packaging
                // fields both take the purchase unit that was set on the calculator.
                RahmenvertragItem ravItem = new RahmenvertragItem()
                {
                    Mandant = Man.Id,
                    Typ = "EK",
                    Matchcode = disArtikel.Matchcode,
                    Bezeichnung1 = artikel.Bezeichnung1,
                    Bezeichnung2 = artikel.Bezeichnung2,
                    Artikelnummer = disArtikel.Artikelnummer,
                    AuspraegungId = disArtikel.AuspraegungID,
                    Kto = dispoItem.Lieferant,
                    Rahmenmenge = mengenVK.GetMenge(dispoItem.DisponierenRahmen.GetValueOrDefault(), ArtikelMengenart.RahmenVK, true),
                    Vertragsbeginn = beginn,
                    Vertragsende = ende,
                    Erstellt = DateFunctions.AppDate,
                    ErstelltBearbeiter = Man.Benutzer.Name,
                    MengeneinheitVKEK = mengenVK.MengeVkMe,
                    VerpackungseinheitVKEK = mengenVK.MengeVkMe,
                    PreiseinheitVKEK = artikelLieferant.PreiseinheitEKValue,
                    UmrechnungsfaktorVKEK = mengenVK.MengeVkUmrechnung,
                    Verwendungsschluessel = "S",
                    PositionItems = new List<RahmenvertragPositionItem>(),
                    Ueberbuchbar = dispoItem.RAVUeberbuchbar.GetValueOrDefault().ToDBBoolean(),
                    IstBeendet = false.ToDBBoolean(),
                    Aktiv = true,
                    Rahmenpreis = dispoItem.RAVEinzelpreis.GetValueOrDefault(),
                };
                ravItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), ravItem.UserDefinedFieldsClassName);
                // Executing reads this location back to find the matching disposition item by
                // article, variant and location. Without it, those First lookups could not tell
                // apart items that differ only by location.
                ravItem.UserDefinedFields["USER_Standort"].Value = dispoItem.Standort;

                // Each contract gets exactly one schedule position, on the first plan date,
                // carrying the full frame quantity. The VDA 4905 date is a six-digit
                // year-month-day string, and the text form is day.month.year.
                RahmenvertragPositionItem ravPosItem = new RahmenvertragPositionItem()
                {
                    Mandant = Man.Id,
                    Datum = plantermin,
                    Menge = ravItem.Rahmenmenge,
                    IstErledigt = false.ToDBBoolean(),
                    GGGeplant = ravItem.Rahmenmenge,
                    DatumVDA4905 = plantermin.ToString(@"yyMMdd"),
                    DatumVDA4905Text = plantermin.ToString(@"dd.MM.yyyy"),
                };
                ravPosItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), ravPosItem.UserDefinedFieldsClassName);

                ravItem.PositionItems.Add(ravPosItem);

                Rahmenvertraege.Add(ravItem);
            }
        }

        protected override void Executing()
        {
            List<Beleg> allBelege = new List<Beleg>();
            // Two items for the same article, variant and supplier at different locations fall
            // into one group and are passed together in a single TryCreateRahmenvertraege call.
            var rvGroups = Rahmenvertraege.Where(r => r.Rahmenmenge > 0).GroupBy(r => new { r.Kto, r.Typ, r.Artikelnummer, r.AuspraegungId });
            foreach (var rvGroup in rvGroups)
            {
                if (!RahmenvertragManager.TryCreateRahmenvertraege(Man, rvGroup.ToList(), AppDate, AppYear, out List<Beleg> belege))
                {
                    // This scans only the contracts of the current group, so errors set on
                    // contracts from earlier groups are not recorded again.
                    foreach (var item in rvGroup.Where(rv => !string.IsNullOrEmpty(rv.BelegCreationFailedFehler)))
                    {
                        // First throws if no item in process matches. Matching depends on the
                        // location field set in Prepare.
                        var dispoItem = DispoItemsInProcess.First(i => i.Artikelnummer == item.Artikelnummer && i.AuspraegungID == item.AuspraegungId && i.Standort == ConversionHelper.ToString(item.UserDefinedFields[@"USER_Standort"].Value));
                        dispoItem.Fehler = item.BelegCreationFailedFehler;
                        // The failure text goes both onto the disposition item and into the
                        // engine's error list.
                        Errors.AppendError(25020, item.BelegCreationFailedFehler);
                    }
                }
                else
                {
                    // Documents from all successful groups are collected, so insertion happens in
                    // one call after the loop.
                    allBelege.AddRange(belege);
                }
            }

            // Delivery dates must be set before insertion, so the inserted documents carry them.
            UpdateBelegeLiefertermin(allBelege);

            var createdBelege = RahmenvertragManager.InsertBelege(Man, allBelege, true);

            foreach (var beleg in createdBelege)
            {
                // Only article positions that map back to a contract are used to locate a
                // disposition item. That item's Fehler is replaced by the document's error
                // summary.
                foreach (BelegPosition belegPosition in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    var item = RahmenvertragData.GetRahmenvertrag(belegPosition);
                    if (item is null)
                    {
                        continue;
                    }
                    var dispoItem = DispoItemsInProcess.First(i => i.Artikelnummer == item.Artikelnummer && i.AuspraegungID == item.AuspraegungId && i.Standort == ConversionHelper.ToString(item.UserDefinedFields[@"USER_Standort"].Value));
                    dispoItem.Fehler = beleg.Errors.GetDescriptionSummary();
                }
                // Each document's errors are also added to the engine's own error list.
                beleg.Errors.CopyTo(Errors);
            }

            // Documents in the list returned by InsertBelege are skipped here. The steps below run
            // only for the remaining collected documents.
            foreach (var beleg in allBelege)
            {
                if (createdBelege.Contains(beleg))
                {
                    continue;
                }
                foreach (BelegPosition belegPosition in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    DisArtikelStatistikBenutzer refItem = GetRefItem(belegPosition.GARRITIXProperties);
                    RahmenvertragItem dispoItemRef = RahmenvertragData.GetRahmenvertrag(belegPosition);
                    if (dispoItemRef is null)
                    {
                        continue;
                    }

                    // One result entry is recorded per article position, with the contract Id as
                    // its main key.
                    DisponierenResults.Add(new DisponierenResultItem
                    {
                        Benutzer = Man.Benutzer.Name,
                        Datum = DateTime.Now,
                        DispoTyp = belnetor.Disposition.DisponierenResultTyp.Rehmenvertrag,
                        HauptId = dispoItemRef.Id.ToString(),
                        Mandant = Man.Id
                    });

                    // The earliest schedule date is used. For example, positions on day 10 and day
                    // 3 give day 3. Each later article position overwrites the document-level
                    // date, so the last matching position wins.
                    beleg.Liefertermin = dispoItemRef.PositionItems.OrderBy(p => p.Datum).FirstOrDefault().Datum.ToDateTime();
                    beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(beleg.Liefertermin).ToInt32;

                    belegPosition.Liefertermin = beleg.Liefertermin;
                    belegPosition.Lieferwoche = beleg.Lieferwoche;

                    // GetRefItem may find no item. Only a found item has its frame quantity reset
                    // to zero and is marked as processed.
                    if (refItem != null)
                    {
                        refItem.DisponierenRahmen = 0;
                        refItem.Bearbeitet = true;
                    }
                }
            }

            // Every item in process that still has no error text has its disposition quantity
            // cleared. This includes items whose Fehler was set to an empty error summary above.
            foreach (var i in DispoItemsInProcess.Where(i => string.IsNullOrEmpty(i.Fehler)))
            {
                i.Disponieren = 0;
            }
        }

        /// <summary>
        /// Gives each document the earliest schedule date of the contract behind each of its
        /// article positions, and the DIN 1355 week of that date. It sets the same values on the
        /// position, so document and position agree.
        /// </summary>
        private void UpdateBelegeLiefertermin(List<Beleg> belege)
        {
            foreach (Beleg beleg in belege)
            {
                foreach (BelegPosition belegPosition in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    var item = RahmenvertragData.GetRahmenvertrag(belegPosition);
                    if (item is null)
                    {
                        continue;
                    }

                    // As in Executing, the document-level date ends up taken from the last article
                    // position that has a contract.
                    beleg.Liefertermin = item.PositionItems.OrderBy(p => p.Datum).FirstOrDefault().Datum.ToDateTime();
                    beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(beleg.Liefertermin).ToInt32;

                    belegPosition.Liefertermin = beleg.Liefertermin;
                    belegPosition.Lieferwoche = beleg.Lieferwoche;
                }
            }
        }
    }
}
