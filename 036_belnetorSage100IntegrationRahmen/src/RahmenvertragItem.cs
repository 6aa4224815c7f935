using System;
using System.Collections.Generic;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Integration.Rahmenvertrag
{
    public partial class RahmenvertragItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.ID.
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.AKTIV.
        /// </summary>
        public Boolean? Aktiv { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.MANDANT.
        /// </summary>
        public Int16 Mandant { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.ERFASSER.
        /// </summary>
        public string Erfasser { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.ERFASSUNGSDATUM.
        /// </summary>
        public DateTime? Erfassungsdatum { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.EDITOR.
        /// </summary>
        public string Editor { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.MODIFIKATIONSDATUM.
        /// </summary>
        public DateTime? Modifikationsdatum { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.TYP.
        /// </summary>
        public string Typ { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RVNR.
        /// </summary>
        public string Rvnummer { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.KONTO.
        /// </summary>
        public string Konto { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.GUELTIGKEITVOM.
        /// </summary>
        public DateTime? GueltigkeitVon { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.GUELTIGKEITBIS.
        /// </summary>
        public DateTime? GueltigkeitBis { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.ARTIKELNUMMER.
        /// </summary>
        public string Artikelnummer { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.AUSPRAEGUNGID.
        /// </summary>
        public Int32 AuspraegungId { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENMENGE.
        /// </summary>
        public decimal? Rahmenmenge { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENMENGEIME.
        /// </summary>
        public Int16? RahmenmengeIme { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENPREIS.
        /// </summary>
        public decimal? Rahmenpreis { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.WKZ.
        /// </summary>
        public string Wkz { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.WIEDERHOLSPERRZEIT.
        /// </summary>
        public Int16? Wiederholsperrzeit { get; set; }

        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BELID.
        /// </summary>
        public Int32? BelID { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BelPosID.
        /// </summary>
        public Int32? BelPosID { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BELEGNUMMER.
        /// </summary>
        public Int32? Belegnummer { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENMENGEBASIS.
        /// </summary>
        public decimal? Rahmenmengebasis { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENMENGEBASISME.
        /// </summary>
        public decimal? RahmenmengebasisME { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.EINHEIT.
        /// </summary>
        public string Einheit { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.UMRECHNUNGSFAKTORVKEK.
        /// </summary>
        public decimal? UmrechnungsfaktorVKEK { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.UMRECHNUNGSFAKTORVPVERP.
        /// </summary>
        public decimal? UmrechnungsfaktorVPVKEK { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENVERTRAGSTEXT.
        /// </summary>
        public string Rahmenvertragstext { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENVERTRAGSTEXTHTML.
        /// </summary>
        public string RahmenvertragstextHTML { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENVERTRAGSTEXTRTF.
        /// </summary>
        public string RahmenvertragstextRTF { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.RAHMENVERTRAGTYP.
        /// </summary>
        public int? RahmenvertragTyp { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BELEGKUERZEL.
        /// </summary>
        public string BelegKuerzel { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BELEGNUMMERKREISCODE.
        /// </summary>
        public string Belegnummerkreiscode { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.ISTRAHMENMENGEALSBEZUGSMENGE.
        /// </summary>
        public int? IstRahmenmengeAlsBezugsmenge { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BESTELLTMENGE.
        /// </summary>
        public decimal? Bestelltmenge { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.BESTELLTMENGEME.
        /// </summary>
        public decimal? Bestelltmengeme { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.GELIEFERTMENGE.
        /// </summary>
        public decimal? Gelieferttmenge { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAG.GELIEFERTMENGEME.
        /// </summary>
        public decimal? Gelieferttmengeme { get; set; }

        /// <summary>
        /// Class name used to look up the user defined fields of the contract; CreateRahmenvertrag
        /// copies these fields onto both the document header and the positions.
        /// </summary>
        public override string UserDefinedFieldsClassName { get { return "Rahmenvertrag"; } }

        /// <summary>
        /// Die Rahmenvertragspositionen des Datensatzes
        /// </summary>
        [belnetor.Shared.Data.SqlIgnoreProperty]
        public List<RahmenvertragPositionItem> PositionItems { get; internal set; }
        /// <summary>
        /// Die der Rahmenvertragsbindung zugeordneten Vorgangspositionen.
        /// </summary>
        [belnetor.Shared.Data.SqlIgnoreProperty]
        public List<RahmenvertagPositionVorgangPositionItem> VorgangPositionItems { get; internal set; }
    }
}
