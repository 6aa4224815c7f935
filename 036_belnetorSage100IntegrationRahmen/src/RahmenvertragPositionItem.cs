using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Telrirel;

namespace belnetor.Sage100.Integration.Rahmenvertrag
{
    /// <summary>
    /// Database row of a contract position plus the order positions assigned to it; user defined
    /// fields are looked up under the class name "RahmenvertragPos".
    /// </summary>
    public class RahmenvertragPositionItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName { get { return "RahmenvertragPos"; } }

        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.ID.
        /// </summary>
        public int RavPosId { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.MANDANT.
        /// </summary>
        public Int16 Mandant { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.RAHMENVERTRAGSID.
        /// </summary>
        public int RahmenId { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.POSTYPE.
        /// </summary>
        public Int16 PosType { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.DATUM.
        /// </summary>
        public DateTime? Datum { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.MENGE.
        /// </summary>
        public decimal? Menge { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.GGGEPLANT.
        /// </summary>
        public decimal? GGGeplant { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.ISTERLEDIGT.
        /// </summary>
        public Int16? IstErledigt { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.ABRUFNR.
        /// </summary>
        public string Abrufnummer { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.NORM.
        /// </summary>
        public string Norm { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.KENNZEICHEN.
        /// </summary>
        public string Kennzeichen { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.ANLAGEARTID.
        /// </summary>
        public Int16 AnlageArtId { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.TERMINART.
        /// </summary>
        public int Terminart { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.DATUMVDA4905.
        /// </summary>
        public string DatumVDA4905 { get; set; }
        /// <summary>
        /// Genaue Beschreibung für das Datenbankfeld RAHMENVERTRAGPOS.DATUMVDA4905TEXT.
        /// </summary>
        public string DatumVDA4905Text { get; set; }

        /// <summary>
        /// Die Vorgangspositionen, die dieser Rahmenvertragsposition zugeordnet wurden.
        /// VorgangPositions wird dabei von der <see cref="RahmenvertragManager"/>-Klasse befüllt.
        /// </summary>
        [SqlIgnoreProperty]
        public List<RahmenvertagPositionVorgangPositionItem> VorgangPositions { get; internal set; }
        /// <summary>
        /// Die gelieferte Menge basierend auf dem Artikel der Rahmenvertragsposition.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal GGGeliefert
        {
            // Throws if VorgangPositions has not been filled; for the same set it equals the
            // delivered sum used in the availability calculation of the manager.
            get { return VorgangPositions.Sum(v => v.GGGeliefert ?? 0); }
        }
    }

    /// <summary>
    /// Eine Vorgangsposition, der eine Rahmenvertragsbindung zugewiesen ist.
    /// </summary>
    public class RahmenvertagPositionVorgangPositionItem : VorgangPositionItem
    {
        /// <summary>
        /// RAHMENVERTRAGPOS.ID, auf die die Position rückverweist.
        /// </summary>
        public int RavPosId { get; set; }
    }
}
