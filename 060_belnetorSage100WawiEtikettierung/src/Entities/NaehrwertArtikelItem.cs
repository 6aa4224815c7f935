/*
 * Holds one nutrition value assigned to an article variant, with its per-hundred and per-portion
 * amounts and its formatting and print flags.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class NaehrwertArtikelItem : belnetor.Shared.Data.UserDefinedFieldEntityBase
    {
        /// <summary>
        /// This entity supplies null where the base class asks for a user-defined fields class
        /// name.
        /// </summary>
        public override string UserDefinedFieldsClassName => null;

        public short Mandant { get; set; }
        public int NaehrwertId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public bool IstFettSchrift { get; set; }
        public bool IstKursivSchrift { get; set; }
        /// <summary>
        /// Both amounts are nullable and independent, so either can be missing. WertOperator is a
        /// free string with no checked values.
        /// </summary>
        public decimal? WertProHundert { get; set; }
        public decimal? WertProPortion { get; set; }
        public bool IstDruck { get; set; }
        public string WertOperator { get; set; }
    }

}
