/*
 * Models one forecast import: a header with Mandant, import id, date, user and type, and a list of
 * sub-items. Each sub-item holds the forecast for one article variant on one date, the value from
 * each individual model, and the name of the best model. Sub-items built with the two-argument
 * constructor take Mandant and ImportId from the values passed in.
 */
using belnetor.AbsatzplanKI.Data;
using System;
using System.Collections.Generic;

namespace belnetor.AbsatzplanKI.Entities
{
    public class VorhersageImportItem
    {
        /// <summary>
        /// Both constructors create this list, so a new header starts with an empty list rather
        /// than null.
        /// </summary>
        public List<VorhersageImportSubItem> ImportSubItems;
        public short Mandant { get; set; }
        public int ImportId { get; set; }
        public DateTime ImportDatum { get; set; }
        public string ImportBenutzer { get; set; }
        public string ImportTyp { get; set; }

        public VorhersageImportItem()
        {
            ImportSubItems = new List<VorhersageImportSubItem>();
        }

        public VorhersageImportItem(short manId, int importId, DateTime importDatum, string importBenutzer,string importTyp)
        {
            Mandant = manId;
            ImportId = importId;
            ImportBenutzer = importBenutzer;
            ImportDatum = importDatum;
            ImportTyp = importTyp;
            ImportSubItems = new List<VorhersageImportSubItem>();
        }
    }

    public class VorhersageImportSubItem
    {
        public short Mandant { get; set; }
        public int ImportId { get; set; }
        public int Id { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungsID { get; set; }
        public DateTime Date { get; set; }
        public decimal Vorhersage { get; set; }
        public decimal EnsembleMean { get; set; }
        public decimal ARIMA { get; set; }
        public decimal SARIMAX { get; set; }
        public decimal HWES { get; set; }
        /// <summary>
        /// RF has only a getter and always returns zero, so a sub-item never carries its own value
        /// for it.
        /// </summary>
        public decimal RF { get { return decimal.Zero; } }
        public decimal DeepLearning { get; set; }
        public decimal GAM { get; set; }
        public string BestesModell { get; set; }
        public decimal XGB { get; set; }

        public VorhersageImportSubItem() { }

        public VorhersageImportSubItem(short manId, int importId)
        {
            Mandant = manId;
            ImportId = importId;
        }
    }
}
