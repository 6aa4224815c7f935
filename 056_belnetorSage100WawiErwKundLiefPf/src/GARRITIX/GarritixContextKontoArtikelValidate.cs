using System;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX
{
    /// <summary>
    /// Context handed to GARRITIX handlers to validate one KontoArtikel record. Handlers can reset
    /// IsValid and report through Errors.
    /// </summary>
    public class GarritixContextKontoArtikelValidate : GarritixContextEngine
    {
        /// <summary>Der zu prüfende ArtikelpositionenKontoArtikel Datensatz</summary>
        private readonly KontoArtikelItem _kontoArtikel;
        private bool _isValid;
        private readonly bool _isNewRecord;

        public GarritixContextKontoArtikelValidate(KontoArtikelItem kontoArtikel, bool isValid, bool isNewRecord)
        {
            // A record is required; null is rejected at construction.
            _kontoArtikel = kontoArtikel ?? throw new ArgumentNullException(nameof(kontoArtikel));
            _isValid = isValid;
            _isNewRecord = isNewRecord;
            Errors = new ApplicationStateInfo();
        }

        /// <summary>Return the item of this belegzeile</summary>
        public KontoArtikelItem KontoArtikel
        {
            get { return _kontoArtikel; }
        }

        /// <summary>The validation result</summary>
        public bool IsValid
        {
            get { return _isValid; }
            set { _isValid = value; }
        }

        /// <summary>Fehlerstatus nach der validierung</summary>
        public ApplicationStateInfo Errors { get; }

        /// <summary>wenn Datensatz neu Aufgenommen wird</summary>
        public bool IsNewRecord => _isNewRecord;
    }
}
