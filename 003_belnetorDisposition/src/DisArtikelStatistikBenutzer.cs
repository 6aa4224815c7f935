/*
 * Holds one row of disposition data for an article, an Auspraegung, a location and a user: key
 * values, planning parameters, supplier and purchase data, order totals and frame-contract dates.
 * It has no logic beyond a copy method, and all values are set and read from outside through
 * public properties. Apart from the keys and two flags, every value-type property is nullable, so
 * callers must treat null as not set rather than as zero.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Disposition
{
    public class DisArtikelStatistikBenutzer
    {
        /// <summary>
        /// The key properties from RecordId to Benutzer are not nullable, so a new instance starts
        /// with 0 for the numeric keys and null for the strings.
        /// </summary>
        public int RecordId { get; set; }
        public int ConnId { get; set; }
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }
        public string Benutzer { get; set; }
        public short? Sicherheitsbestandberechnen { get; set; }
        public short? PlanAusVKberechnen { get; set; }
        public short? Wiederbeschaffungszeit { get; set; }
        public int? Planungszyklus { get; set; }
        public int? Qualitaetssicherungszeit { get; set; }
        public int? Beschaffungszyklus { get; set; }
        public int? BZRahmen { get; set; }
        public decimal? Mindestbestand { get; set; }
        public decimal? SicherheitsbestandFaktorBenutzer { get; set; }
        public decimal? DispoBedarf { get; set; }
        public decimal? Dispovorschlag { get; set; }
        public decimal? Disponieren { get; set; }
        public decimal? DisponierenEKME { get; set; }
        public decimal? DispoVorschlagRahmen { get; set; }
        public decimal? DisponierenRahmen { get; set; }
        public string Lieferant { get; set; }
        public string LieferantMatchcode { get; set; }
        public decimal? MindestestellmengeBasisME { get; set; }
        public decimal? GebindeBasisME { get; set; }
        public string Einkaufsmengeneinheit { get; set; }
        public decimal? UmrechnungsfaktorEK { get; set; }
        public short? WiederbeschaffungszeitLieferant { get; set; }
        public DateTime? Liefertermin { get; set; }
        public string Bestellnummer { get; set; }
        public decimal? EinzelpreisBasisME { get; set; }
        public int? PreiseinheitEK { get; set; }
        public decimal? Rabatt { get; set; }
        public decimal? Gesamtpreis { get; set; }
        public decimal? GesamtGewicht { get; set; }
        public decimal? GesamtVolumen { get; set; }
        public decimal? GesamtWertMEK { get; set; }
        public decimal? GesamtWertKEK { get; set; }
        public decimal? GesamtWertLEK { get; set; }
        /// <summary>
        /// The RAV-suffixed properties mirror the totals above them one by one, from Gesamtpreis to
        /// GesamtWertLEK, as a second set of the same figures.
        /// </summary>
        public decimal? GesamtpreisRAV { get; set; }
        public decimal? GesamtGewichtRAV { get; set; }
        public decimal? GesamtVolumenRAV { get; set; }
        public decimal? GesamtWertMEKRAV { get; set; }
        public decimal? GesamtWertKEKRAV { get; set; }
        public decimal? GesamtWertLEKRAV { get; set; }
        public int? AnzahlPreise { get; set; }
        public DateTime? BisDatum { get; set; }
        public DateTime? RahmenvertragBeginn { get; set; }
        public DateTime? RahmenvertragEnde { get; set; }
        public DateTime? RahmenvertragErsterPlantermin { get; set; }
        public bool? Bearbeitet { get; set; }
        /// <summary>
        /// Unlike Bearbeitet, this flag and IstFertigungsartikel are plain bool values that default
        /// to false, and they are the only properties marked SqlIgnoreProperty.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstBestellartikel { get; set; }
        [SqlIgnoreProperty]
        public bool IstFertigungsartikel { get; set; }
        public string Fehler { get; set; }
        public DateTime? SollStart { get; set; }
        public DateTime? SollEnde { get; set; }
        public DisArtikelStatistikBenutzer Clone()
        {
            // MemberwiseClone copies every property value. All of them are value types, nullable
            // value types or immutable strings, so changing a property on the copy never alters
            // the original.
            return (DisArtikelStatistikBenutzer)this.MemberwiseClone();
        }
        public DateTime? WiederVerfuegbarDatum { get; set; }
        public int? Prioritaet { get; set; }
        public int? WBZRahmen { get; set; }
        public int? PpsWiederbeschaffungszeit { get; set; }
        public string StatistikArtikelnummer { get; set; }
        public int? StatistikAuspraegungId { get; set; }
        public decimal? Dispofaktor { get; set; }
        public string Dispostapel { get; set; }
        public decimal? DispostapelMenge { get; set; }
        public bool? RAVUeberbuchbar { get; set; }
        public decimal? RAVEinzelpreis { get; set; }
        public decimal? EinzelpreisEKME { get; set; }
    }
}
