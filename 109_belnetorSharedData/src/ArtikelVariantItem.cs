/*
 * Holds the per-variant data of an article, identified by Artikelnummer, Mandant and
 * AuspraegungID. It carries stock figures, purchase prices, EAR fields, reorder settings and the
 * WS-prefixed flags, dates and quantities; ArtikelItem keeps these items in Varianten.
 */
using System;
using belnetor.Shared.FromSage;
using Dapper;

namespace belnetor.Shared.Data
{
    public class ArtikelVariantItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName
        {
            // The plural name "ArtikelVarianten" differs from the type name and must match
            // wherever user fields are looked up for this entity.
            get { return "ArtikelVarianten"; }

        }
        public string Artikelnummer { get; set; }
        public short Mandant { get; set; }
        public int AuspraegungID { get; set; }
        public string EANNummer { get; set; }
        public string ABCKlasse { get; set; }
        /// <summary>
        /// The three stock figures are independent nullable values; nothing here derives
        /// LagerbestandVerfuegbar from the other two, so each must come from the source row.
        /// </summary>
        public decimal? Lagerbestand { get; set; }
        public decimal? LagerbestandOhneDispo { get; set; }
        public decimal? LagerbestandVerfuegbar { get; set; }
        public decimal? Gewicht { get; set; }
        public decimal? GewichtLME { get; set; }
        public decimal? LetzterEK { get; set; }
        public decimal? MittlererEK { get; set; }
        public decimal? KalkulatorischerEK { get; set; }
        public decimal? LetzterFEK { get; set; }
        public short? HatZubehoer { get; set; }
        public short? EARMeldepflicht { get; set; }
        public string EARRegNr { get; set; }
        public string EARMarke { get; set; }
        public string EARKategorie { get; set; }
        public string EARGeraeteart { get; set; }
        public string EARProduktgruppe { get; set; }
        public decimal? EARGewicht { get; set; }
        public string FormelID { get; set; }
        public short? Dispoformel { get; set; }
        public decimal? Dispofaktor { get; set; }
        public decimal? Bestellmenge { get; set; }
        public int? Bestellzeitpunkt { get; set; }
        public decimal? Meldebestand { get; set; }
        public string Hauptlieferant { get; set; }
        public string LetzterLieferant { get; set; }
        public short? Wiederbeschaffungszeit { get; set; }

        /// <summary>
        /// The WS flags are plain bools and read false when not set, and WSMindestbestellmenge and
        /// WSStaffelung read 0. The WSTermin dates are nullable and stay null when no date is
        /// stored. WSGuid is kept as a string and is never parsed here.
        /// </summary>
        public bool WSIstWebshopArtikel { get; set; }
        public bool WSIstVerkaufsArtikel { get; set; }
        public DateTime? WSTerminVerkaufAb { get; set; }
        public bool WSIstSichtbar { get; set; }
        public bool WSIstNeu { get; set; }
        public DateTime? WSTerminNeuBis { get; set; }
        public short WSLagerAnzeige { get; set; }
        public bool WSZeigeHersteller { get; set; }
        public string WSGuid { get; set; }
        public bool WSIstGeaendert { get; set; }
        public bool WSIstHauptbildGeaendert { get; set; }
        public bool WSIstGalerieGeaendert { get; set; }
        public string WSAktuellesHauptbild { get; set; }
        public string WSAktuelleGaleriebilder { get; set; }
        public bool WSIstStandardvariante { get; set; }
        public DateTime? WSTerminVerkaufBis { get; set; }
        public decimal WSMindestbestellmenge { get; set; }
        public decimal WSStaffelung { get; set; }
    }
}
