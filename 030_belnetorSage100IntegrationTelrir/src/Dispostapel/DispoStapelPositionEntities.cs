using System;
using System.Linq;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data.Entities.Main;

using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Telrirel.Dispostapel
{
    /// <summary>
    /// Extentions für DispostapelItem
    /// </summary>
    public static class DispoStapelExt
    {
        /// <summary>
        /// belnetor Standard Entity Erweiterung CreatePosition
        /// </summary>
        public static DispostapelPositionenItem CreatePosition(this DispostapelItem stapel, Mandant man)
        {
            // Copies the batch key and dates from the header so the line belongs to this batch;
            // the delivery date starts equal to the order date.
            DispostapelPositionenItem item = man.MainDevice.Entities.DispostapelPositionen.CreateItem();
            item.Mandant = stapel.Mandant;
            item.Stapelkennung = stapel.Stapelkennung;
            item.Bestelltermin = stapel.Bestelltermin;
            item.Liefertermin = stapel.Bestelltermin;
            // Week numbers follow DIN 1355 calendar weeks; a missing date falls back to DateTime's
            // default value before the week is computed.
            item.Bestellwoche = CalendarWeekDIN1355.FromDate(item.Bestelltermin.GetValueOrDefault()).ToInt32;
            item.Lieferwoche = CalendarWeekDIN1355.FromDate(item.Liefertermin.GetValueOrDefault()).ToInt32;
            return item;
        }
    }

    /// <summary>
    /// Manager abstrahiert den Dispostapel und seine DispoPositionen.
    /// </summary>
    public class DispostapelManager
    {
        /// <summary>
        /// erstellter Stapel - es wird immer nur ein Stapel unterstützt.
        /// </summary>
        public DispostapelItem DispoStapel { get; private set; }
        /// <summary>
        /// Standorte mit denen der Stapel verknüpft ist.
        /// </summary>
        public System.Collections.Generic.List<belnetor.Sage100.Integration.Standort.Data.DispoStapelStandort> Standorte { get; } = new System.Collections.Generic.List<belnetor.Sage100.Integration.Standort.Data.DispoStapelStandort>();
        /// <summary>
        /// Positionen die bei Execute im Stapel gespeichert werden.
        /// </summary>
        public System.Collections.Generic.List<DispostapelPositionenItem> Stapelpositionen { get; } = new System.Collections.Generic.List<DispostapelPositionenItem>();
        /// <summary>
        /// Mandant
        /// </summary>
        private readonly Mandant Mandant;

        /// <summary>
        /// Stapel und übergebenen Dispo-Mandanten zuordnen.
        /// </summary>
        public DispostapelManager(Mandant man)
        {
            Mandant = man;
        }

        /// <summary>
        /// Dispostapel-Objekt erzeugen mit Defaultwerten.
        /// </summary>
        /// <param name="kennung"></param>
        /// <param name="bestelltermin"></param>
        /// <param name="dispotermin"></param>
        /// <param name="mindestBestellmenge"></param>
        /// <param name="gebindefaktor"></param>
        public DispostapelItem CreateDispoStapel(string kennung, DateTime bestelltermin, DateTime dispotermin, bool mindestBestellmenge, bool gebindefaktor)
        {
            // Only one batch per manager, because lines, locations and Execute all refer to this
            // single DispoStapel.
            if (DispoStapel != null)
                throw new InvalidOperationException($"Supports only one dispostappel. Use new Instance");
            //alle relevanten Eigenschaften setzen
            DispoStapel = Mandant.MainDevice.Entities.Dispostapel.CreateItem();
            DispoStapel.Mandant = Mandant.Id;
            // Only the date part is kept, so any time of day passed in is dropped before the week
            // numbers are derived.
            DispoStapel.Bestelltermin = bestelltermin.Date;
            DispoStapel.Dispotermin = dispotermin.Date;
            DispoStapel.Bestellwoche = CalendarWeekDIN1355.FromDate(DispoStapel.Bestelltermin.GetValueOrDefault()).ToInt32;
            DispoStapel.Dispowoche = CalendarWeekDIN1355.FromDate(DispoStapel.Dispotermin.GetValueOrDefault()).ToInt32;
            DispoStapel.Stapelkennung = kennung;

            // These two flags decide later in SetMengeBasis whether the minimum order quantity and
            // the pack size round the ordered quantity up.
            DispoStapel.Mindestbestellmenge = mindestBestellmenge;
            DispoStapel.Gebindefaktor = gebindefaktor;

            return DispoStapel;
        }

        /// <summary>
        /// Neue DispoPosition hinzufügen.
        /// Achtung: es wird die Varinante des Artikels - die im aktuellen Hauptlieferanten hinterlegt ist -
        /// geholt und zugewiesen. Falls eine andere Lieferantenvariante zugewiesen werden soll wird die Methode mit lieferant Parameter benötigt!
        /// </summary>
        /// <param name="lieferant">Lieferant</param>
        /// <param name="artikel">Artikelnummer.</param>
        /// <param name="auspraegungId">VariantenId.</param>
        /// <param name="mengeBasis">Menge.</param>
        /// <returns>DispostapelPositionenItem</returns>
        public DispostapelPositionenItem CreatePosition(string lieferant, string artikel, int auspraegungId, decimal mengeBasis)
        {
            // Passing false means a blocked or missing supplier does not throw here.
            return CreatePosition(lieferant, artikel, auspraegungId, mengeBasis, false);
        }

        /// <summary>
        /// Neue DispoPosition hinzufügen.
        /// </summary>
        /// <param name="lieferant">Lieferant</param>
        /// <param name="artikel">Artikelnummer.</param>
        /// <param name="auspraegungId">VariantenId.</param>
        /// <param name="mengeBasis">Menge.</param>
        /// <param name="validateLieferant">Blockt bzw. wirft schon die frühzeitige Sage Exceptgion, wenn der Lieferant gesperrt ist. Dann bleibt auch ggf. der Default Einzelpreis in der Position erhalten.</param>
        /// <returns>DispostapelPositionenItem</returns>
        public DispostapelPositionenItem CreatePosition(string lieferant, string artikel, int auspraegungId, decimal mengeBasis, bool validateLieferant)
        {
            //neues Objekt erzeugen aus DispoStapelPositionenItem;
            DispostapelPositionenItem item = DispoStapel.CreatePosition(Mandant);

            //und initialisieren
            item.SetArtikel(Mandant, DispoStapel, lieferant, artikel, auspraegungId, validateLieferant);
            // Order matters: the quantity needs the units and pack data set by SetArtikel, and the
            // price lookup then uses the resulting Menge for quantity-dependent prices.
            item.SetMengeBasis(DispoStapel, mengeBasis);
            item.QueryEinzelpreis(Mandant);
            // Runs last because the total depends on the price, discount and price unit fetched
            // just before.
            item.CalculateBetrag(Mandant);
            return item;
        }

        /// <summary>
        /// Dispostapel er- und abspeichern.
        /// </summary>
        public void Execute()
        {
            //Stapel speichern
            DispoStapel.Save();
            //Positionen speichern
            Stapelpositionen.ForEach(
                p =>
                {
                    //UID
                    p.ID = Mandant.MainDevice.GetTan("ELBELORDispoStapelPositionen", Mandant.Id);
                    // Each line gets a fresh ID from GetTan just before its save, after the batch
                    // header has been saved; the returned item is only saved if the caller has
                    // added it to Stapelpositionen.
                    p.Save();
                });
            //Standorte wegschreiben falls gefüllt
            Standorte.ForEach(b => belnetor.Sage100.Integration.Standort.Data.DispoStapelStandortData.Save(Mandant, b));
        }

        /// <summary>
        /// Zusaätzlichen Standort speichern
        /// </summary>
        /// <param name="standort"></param>
        public void AddStandort(string standort)
        {
            // Empty or blank names are ignored and do not throw.
            if (string.IsNullOrWhiteSpace(standort))
                return;
            //kein Standort wenn Stapel nicht gefüllt
            if (DispoStapel == null || string.IsNullOrWhiteSpace(DispoStapel.Stapelkennung))
                return;
            //Standort bereits vorhanden
            if (Standorte.Any(b => b.Standort.ToLower() == standort.ToLower()))
                return;
            //Objekt erzeugen und anhängen.
            var disponStandort = new belnetor.Sage100.Integration.Standort.Data.DispoStapelStandort()
            {
                Mandant = Mandant.Id,
                Stapelkennung = DispoStapel.Stapelkennung,
                Stapeltyp = DispoStapel.Stapeltyp,
                Standort = standort
            };
            // Only kept in memory; written to the database in Execute.
            Standorte.Add(disponStandort);
        }
    }
}
