/*
 * Turns the order items of a disposition run into disposition batches, one per location, and
 * writes a disposition position for each item. Prepare saves each batch and its location record
 * through CreateStapel, then builds positions through GetDispoPos and calculates their quantity,
 * prices and amount. Executing later writes those positions and records one result per batch. The
 * three collections below are filled in Prepare and read in Executing, so Init must run first to
 * set Man, and Prepare must run before Executing.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Disposition;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Disposition;
using belnetor.Sage100.Integration.Standort.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Disposition
{
    public class DispoStapelBuildEngine : BuildEngine
    {
        private bool _mitStandort;

        /// <summary>
        /// Batches created in this run, keyed by Stapelkennung; Executing iterates this to know
        /// which batches to write.
        /// </summary>
        private readonly Dictionary<string, DispostapelItem> _dispoStapel =
            new Dictionary<string, DispostapelItem>();

        /// <summary>
        /// Location record per batch, keyed as "Stapelkennung::Standort".
        /// </summary>
        private readonly Dictionary<string, DispoStapelStandort> _dispoStapelStandorte =
            new Dictionary<string, DispoStapelStandort>();

        /// <summary>
        /// Every position built in Prepare, later filtered per batch by Stapelkennung in Executing.
        /// </summary>
        private readonly List<DispositionPosition> dispoPositionen = new List<DispositionPosition>();

        public DateTime _belegdatum;
        public short _belegjahr;

        public override void Init(Mandant man, int connId, DateTime appDate, short appYear)
        {
            base.Init(man, connId, appDate, appYear);
            _mitStandort = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250200516));
        }

        /// <summary>
        /// Loads or creates one batch, fills its fields and saves it, then loads or creates the
        /// matching location record and saves that too. With a blank name a fresh number is drawn
        /// from the "abaDisStapelNummer" counter, so each call makes a new batch. With a given
        /// name, any later call for the same name returns at the cache check before a location
        /// record is added.
        /// </summary>
        private void CreateStapel(string stapel, DateTime termin, string standort,
            bool gebindeFaktor, bool mindestBestellMenge, bool tagGenau)
        {
            if (string.IsNullOrWhiteSpace(stapel))
                stapel = $"{Man.MainDevice.GetTan("abaDisStapelNummer", Man.Id)}";

            if (_dispoStapel.ContainsKey(stapel))
                return;

            // An existing batch with this name, type 0 and this mandant is reused and its fields
            // are overwritten below.
            var existingStapel = Man.MainDevice.Entities.Dispostapel.GetItem(stapel, 0, Man.Id);
            var stapelItem = existingStapel ?? Man.MainDevice.Entities.Dispostapel.CreateItem();


            stapelItem.Stapelkennung = stapel;
            stapelItem.Mandant = Man.Id;
            stapelItem.Stapeltyp = 0;

            // Day-exact mode keeps the given date. Otherwise the order date moves to the first day
            // of its DIN 1355 week, so a Thursday date becomes the Monday of that week, while the
            // week number stays the same.
            if (tagGenau)
            {
                stapelItem.Bestelltermin = termin;
                stapelItem.Bestellwoche = CalendarWeekDIN1355.FromDate(termin).ToInt32;
            }
            else
            {
                stapelItem.Bestellwoche = CalendarWeekDIN1355.FromDate(termin).ToInt32;
                stapelItem.Bestelltermin = CalendarWeekDIN1355.FromDate(termin).FirstDayDate;
            }

            stapelItem.Gebindefaktor = gebindeFaktor;
            stapelItem.Mindestbestellmenge = mindestBestellMenge;

            // The location is stored in a user-defined field of the batch itself, as well as in
            // the separate location record.
            stapelItem.UserDefinedFields["USER_Standort"].Value = standort;

            _dispoStapel.Add(stapel, stapelItem);
            Man.MainDevice.Entities.Dispostapel.Adapter.Save(stapelItem);

            // The stored location record is reused if present; either way it is saved below.
            var singleDispostapelstandort = DispoStapelStandortData.Get(Man,
                stapel, standort);

            if (singleDispostapelstandort == null)
                singleDispostapelstandort = new DispoStapelStandort
                {
                    Mandant = Man.Id,
                    Standort = standort,
                    Stapelkennung = stapel,
                    Stapeltyp = 0
                };

            if (!_dispoStapelStandorte.ContainsKey(stapel + "::" + standort))
                _dispoStapelStandorte.Add(stapel + "::" + standort, singleDispostapelstandort);

            DispoStapelStandortData.Save(Man, singleDispostapelstandort);
        }

        /// <summary>
        /// Finds the ID of a stored position matching batch, article, variant, supplier and
        /// delivery date. The date is compared without time, and QueryFirstOrDefault gives 0 when
        /// no row matches, which GetDispoPos treats as a new position.
        /// </summary>
        private int GetDispoPosId(string kennung, string artikel, int auspraegungId,
            string lieferant, DateTime liefertermin)
        {
            const string query =
                "select ID from ELBELORDispostapelPositionen where Mandant = @mandant and Stapelkennung = @kennung" +
                " and Artikelnummer = @artikel and AuspraegungId = @auspraegungId" +
                " and Lieferant = @lieferant and Liefertermin = @liefertermin";

            return Man.MainDevice.QueryFirstOrDefault<int>(query,
                new
                {
                    mandant = Man.Id,
                    kennung,
                    artikel,
                    auspraegungId,
                    lieferant,
                    liefertermin = liefertermin.Date
                });
        }

        /// <summary>
        /// Builds the position for one item and adds it to dispoPositionen. The defaults for
        /// supplier and delivery date are applied before the lookup, so a repeated run finds the
        /// same stored row.
        /// </summary>
        private DispositionPosition GetDispoPos(DispositionStapel stapel, DisArtikelStatistikBenutzer item)
        {
            var lieferant = item.Lieferant;
            if (string.IsNullOrWhiteSpace(lieferant))
                lieferant = "Kein Lieferant";

            var liefertermin = item.Liefertermin ?? DateTime.Today;

            var ddx = GetDispoPosId(stapel.Stapelkennung, item.Artikelnummer, item.AuspraegungID,
                lieferant, liefertermin);
            var disPos = new DispositionPosition();
            disPos.Initialize((short) 255);
            disPos.MandantId = Man.Id;
            disPos.Stapelkennung = stapel.Stapelkennung;

            // A stored position is read first so it is reused; its article, supplier and date
            // fields are then set again below.
            if (ddx > 0)
            {
                disPos.Read(Man, ddx);
            }

            // Quantities are passed as zero here; Prepare sets MengeBasis and recalculates
            // afterwards.
            disPos.SetArtikeldaten(stapel, item.Artikelnummer,
                item.AuspraegungID, lieferant,
                decimal.Zero, decimal.Zero, false);

            disPos.Lieferantennummer = lieferant;
            disPos.Liefertermin = liefertermin;
            disPos.Lieferwoche = CalendarWeekDIN1355.FromDate(liefertermin).ToInt32;

            // Order date and week come from the batch, not from the item.
            disPos.Bestelltermin = stapel.Bestelltermin;
            disPos.Bestellwoche = stapel.Bestellwoche;
            dispoPositionen.Add(disPos);
            return disPos;
        }

        /// <summary>
        /// Requires the four parameters checked below and throws ArgumentException carrying the
        /// missing parameter's name. The day-exact flag comes from mandant property 40036, read
        /// with default 0.
        /// </summary>
        public override void Prepare(ParameterBag bag)
        {
            if (!bag.ExistParameter("Dispostapel")) throw new ArgumentException("Dispostapel");
            if (!bag.ExistParameter("Termin")) throw new ArgumentException("Termin");
            if (!bag.ExistParameter("GebindeFaktor")) throw new ArgumentException("GebindeFaktor");
            if (!bag.ExistParameter("MindestBestellMenge")) throw new ArgumentException("MindestBestellMenge");

            var stapeltype = ConversionHelper.ToString(bag.StringValues["Dispostapel"]);
            var termin = ConversionHelper.ToDateTime(bag.ObjectValues["Termin"]);
            var standort = bag.ExistParameter("Standort")
                ? ConversionHelper.ToString(bag.StringValues["Standort"])
                : "";
            var gebindeFaktor = ConversionHelper.ToBoolean(bag.ShortValues["GebindeFaktor"]);
            var mindestBestellMenge = ConversionHelper.ToBoolean(bag.ShortValues["MindestBestellMenge"]);
            var tagGenau = ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(40036, 0));

            // A deferred LINQ filter over DispoItems, so it is evaluated again on every
            // enumeration here and in Executing; only order items take part.
            DispoItemsInProcess = DispoItems.Where(d => d.IstBestellartikel);
            foreach (var item in DispoItemsInProcess)
            {
                // Calls CreateStapel only while no location record exists for the item's location
                // yet. With a blank batch name this gives one batch per distinct location.
                if (!_dispoStapelStandorte.Any(p => p.Value.Standort == item.Standort))
                    CreateStapel(stapeltype, termin, item.Standort, gebindeFaktor,
                        mindestBestellMenge, tagGenau);
            }

            foreach (var stapelItem in _dispoStapel)
            {
                var stapel = new DispositionStapel(Man)
                {
                    Stapelkennung = stapelItem.Value.Stapelkennung,
                    Bestellwoche = stapelItem.Value.BestellwocheValue,
                    Dispositionswoche = stapelItem.Value.DispowocheValue,
                    Bestelltermin = stapelItem.Value.BestellterminValue,
                    Dispositionstermin = stapelItem.Value.DispoterminValue,
                    AnzahlBestellvorschlaege = 0,
                    AnzahlFertigungsanforderungen = 0,
                    AnzahlFremdfertigung = 0,
                    MitGebindefaktor = stapelItem.Value.Gebindefaktor,
                    MitMindestbestellmenge = stapelItem.Value.Mindestbestellmenge,
                };

                // The batch's location is taken from the first location record whose key contains
                // this batch's name.
                var dispoStapelStandort =
                    _dispoStapelStandorte.FirstOrDefault(p => p.Key.Contains(stapelItem.Key));

                var dispoItems = DispoItemsInProcess.Where(p => p.Standort == dispoStapelStandort.Value.Standort);
                // The proposal count equals the number of items at that location.
                stapel.AnzahlBestellvorschlaege = dispoItems.Count();
                foreach (var item in dispoItems)
                {
                    var disPos = GetDispoPos(stapel, item);

                    // A null Disponieren quantity counts as 0. The amount is calculated last,
                    // after quantity and prices have been set.
                    disPos.MengeBasis = item.Disponieren.GetValueOrDefault();
                    disPos.CalculateMenge(stapel, (short) 1);
                    disPos.RefreshPreise(stapel);
                    disPos.CalculateBetrag(stapel);
                }
            }
        }

        /// <summary>
        /// Writes each batch's positions. The item behind a position is found by article, variant
        /// and the batch's location. A successful write clears its open quantity and marks it done.
        /// A failure stores the message plus article number on the item and adds it to Errors with
        /// code 25020, then moves on to the next position.
        /// </summary>
        protected override void Executing()
        {
            foreach (var stapelItem in _dispoStapel)
            {
                var dispoStapelStandort = _dispoStapelStandorte.FirstOrDefault(p => p.Key.Contains(stapelItem.Key));
                var dispositionspositionen = dispoPositionen.Where(p => p.Stapelkennung == stapelItem.Value.Stapelkennung);

                foreach (var disPos in dispositionspositionen)
                {
                    var item = DispoItemsInProcess.FirstOrDefault(i =>
                        i.Artikelnummer == disPos.Artikelnummer && i.AuspraegungID == disPos.AuspraegungsHandle
                                                                &&
                                                                i.Standort == dispoStapelStandort.Value.Standort);
                    try
                    {
                        disPos.Write(Man);

                        //zurücksetzen der bereits dispionierten disponieren Menge
                        item.Disponieren = 0;
                        item.Bearbeitet = true;
                    }
                    catch (Exception e)
                    {
                        item.Fehler = e.Message + " (" + disPos.Artikelnummer + ")";
                        Errors.AppendError(25020, item.Fehler);
                    }
                }

                // One result per batch is recorded even when some of its positions failed to
                // write.
                DisponierenResults.Add(new DisponierenResultItem
                {
                    Benutzer = Man.Benutzer.Name,
                    Datum = DateTime.Now,
                    DispoTyp = DisponierenResultTyp.Dispostapel,
                    HauptId = stapelItem.Value.Stapelkennung,
                    Mandant = Man.Id,
                });
            }
        }
    }
}
