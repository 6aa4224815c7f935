/*
 * Holds one stock line of an article variant for label printing, as settable properties on top of
 * UserDefinedFieldEntityBase.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class EtikettendruckLagerbestandItem : UserDefinedFieldEntityBase
    {
        public int ConnId { get; set; }
        public int Id { get; set; }
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Matchcode { get; set; }
        public string Lagermengeneinheit { get; set; }
        public bool Chargenpflicht { get; set; }
        public bool Nachweispflicht { get; set; }
        public decimal Bestand { get; set; }
        public int Faktor { get; set; }
        public short StandardAnzahl { get; set; }
        /// <summary>
        /// The mode is kept as a raw short, not as the ChargeSerienNrModes enum, so callers do the
        /// conversion.
        /// </summary>
        public short ModeChargeSerienNr { get; set; }
        public string ChargeSerienNr { get; set; }
        public int Anzahl { get; set; }


        /// <summary>
        /// This entity supplies null where the base class asks for a user-defined fields class
        /// name.
        /// </summary>
        public override string UserDefinedFieldsClassName => null;
    }
}
