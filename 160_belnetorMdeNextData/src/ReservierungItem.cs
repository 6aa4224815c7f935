using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// A stock reservation. It has no table attribute, so its mapping is set outside this class.
    /// </summary>
    public class ReservierungItem
    {
        /// <summary>
        /// Liefert oder setzt die ReservierungsID.
        /// </summary>
        public int ReservierungsID { get; set; }

        /// <summary>
        /// Liefert oder setzt den Mandanten.
        /// </summary>
        public short Mandant { get; set; }

        /// <summary>
        /// Liefert oder setzt den Typ.
        /// </summary>
        public short? Type { get; set; }

        /// <summary>
        /// Liefert oder setzt die BelPosID.
        /// </summary>
        public int? BelPosID { get; set; }

        /// <summary>
        /// Liefert oder setzt die BelPosStID.
        /// </summary>
        public int? BelPosStID { get; set; }

        /// <summary>
        /// Liefert oder setzt die PlatzID.
        /// </summary>
        public int? PlatzID { get; set; }

        /// <summary>
        /// Liefert oder setzt die VorPosID.
        /// </summary>
        public int? VorPosID { get; set; }

        /// <summary>
        /// Liefert oder setzt die Artikelnummer.
        /// </summary>
        public string Artikelnummer { get; set; }

        /// <summary>
        /// Liefert oder setzt die Auspraegung.
        /// </summary>
        public int? AuspraegungID { get; set; }

        /// <summary>
        /// Liefert oder setzt die Mengen Lager
        /// </summary>
        public decimal? MengeLager { get; set; }

        /// <summary>
        /// Liefert oder setzt die Mengen Basis
        /// </summary>
        public decimal? MengeBasis { get; set; }
        
        /// <summary>
        /// Liefert oder setzt die ReservierungWirkung.
        /// </summary>
        public short? ReservierungWirkung { get; set; }

        /// <summary>
        /// Liefert oder setzt die BelID.
        /// </summary>
        public int? BelID { get; set; }

        /// <summary>
        /// Liefert oder setzt das StatusDatum.
        /// </summary>
        public DateTime? StatusDatum { get; set; }

        /// <summary>
        /// Liefert oder setzt den StatusBenutzer;
        /// </summary>
        public string StatusBenutzer { get; set; }

        /// <summary>
        /// Liefert oder setzt das Ablaufdatum;
        /// </summary>
        public DateTime? Ablaufdatum { get; set; }

        /// <summary>
        /// Stored in the table, whereas Seriennummer is not.
        /// </summary>
        public string Charge { get; set; }

        /// <summary>
        /// Stays out of SQL and is kept only in memory.
        /// </summary>
        [SqlIgnoreProperty]
        public string Seriennummer { get; set; }


        /// <summary>
        /// Liefert oder setzt den IstGeloescht Wert.
        /// </summary>
        public bool IstGeloescht { get; set; }

        /// <summary>
        /// Liefert oder setzt die Versandeinheit.
        /// </summary>
        public long? Versandeinheit { get; set; }

        /// <summary>
        /// Liefert oder setzt das Belegjahr.
        /// </summary>
        public short? Belegjahr { get; set; }

        /// <summary>
        /// Liefert oder setzt die StueckID;
        /// </summary>
        public int? StID { get; set; }

        /// <summary>
        /// Liefert oder setzt die MDE BelegID.
        /// </summary>
        public long? MdeBelID { get; set; }

        /// <summary>
        /// Liefert oder setzt die MDEBelPosID;
        /// </summary>
        public int? MdeBelPosID { get; set; }

        /// <summary>
        /// Liefert oder setzt den IstTemporär.
        /// </summary>
        public bool IstTemporaer { get; set; }

        /// <summary>
        /// Liefert oder setzt das Erstelldatum.
        /// </summary>
        public DateTime ErstelltDatum { get; set; }

        /// <summary>
        /// Liefert oder setzt die Erfassungs-ID.
        /// </summary>
        public int? ErfassungsID { get; set; }

        /// <summary>
        /// Liefert oder setzt die ErfassungsID Sub
        /// </summary>
        public int? ErfassungsIdSub { get; set; }

        /// <summary>
        /// Liefert oder setzt den Bestand Basis.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal BestandBasis { get; set; }
    }
}
