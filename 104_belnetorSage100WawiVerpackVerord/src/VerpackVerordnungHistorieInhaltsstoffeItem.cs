/*
 * Holds one Inhaltsstoff history row: the quantity in grams, the source article and AuspraegungID
 * with its Einsatzmenge and type, the RessourceMenge and WareneinsatzMenge, and the Land rows in
 * Laender.
 */
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    /// <summary>
    /// Entität repräsentiert einen Inhaltsstoff-Historie-Datensatz.
    /// </summary>
    public class VerpackVerordnungHistorieInhaltsstoffeItem
    {
        public int ID { get; set; }

        public int HistorieID { get; set; }

        public Int16? Mandant { get; set; }

        public string Inhaltsstoff { get; set; }

        public decimal? MengeInGramm { get; set; }

        public string HerkunftArtikelnummer { get; set; }

        public int? HerkunftAuspraegungID { get; set; }

        public decimal HerkunftEinsatzmenge { get; set; }

        /// <summary>
        /// New objects start with FaBelegePositionenMenge unless a loaded or assigned value
        /// replaces it.
        /// </summary>
        public EinsatzMengeMode HerkunftEinsatzmengeTyp { get; set; } = EinsatzMengeMode.FaBelegePositionenMenge;

        public decimal RessourceMenge { get; set; }

        public decimal WareneinsatzMenge { get; set; }

        /// <summary>
        /// Filled by the caller before VerpackVerordnungHistorieInhaltsstoffeData.Save, which
        /// inserts each entry as its own row.
        /// </summary>
        [SqlIgnoreProperty]
        public List<VerpackVerordnungHistorieInhaltsstoffeLandItem> Laender { get; private set; } = new List<VerpackVerordnungHistorieInhaltsstoffeLandItem>();
    }
}
