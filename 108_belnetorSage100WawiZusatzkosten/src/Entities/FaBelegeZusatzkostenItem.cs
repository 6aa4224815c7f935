  /*
   * Holds one additional-cost row for a document. It includes the cost type and amounts, how the
   * amount is spread and priced, and the accounts and creditor. It also has flags for manual
   * entry, deferral and deletion, an optional reference to another document, line or record, and
   * an assignment kind. It is a plain data carrier with no behaviour. The attributes bind
   * properties to SQL columns whose names differ in casing or suffix.
   */
  using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using Convert = System.Convert;
using Renlarex.OfficeLine.Engine.Data.SqlClient;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Tools.Validation;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class FaBelegeZusatzkostenItem
    {
        public Int16 Mandant { get; set; }

        /// <summary>
        /// ID, BelID and RueckmeldungID are required ints, so a missing value arrives as 0 rather
        /// than null.
        /// </summary>
        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }

        [SqlColumnNameProperty("BelID")]
        public int BelId { get; set; }

        [SqlColumnNameProperty("RueckmeldungID")]
        public int RueckmeldungId { get; set; }
        
        public string Kostenart { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>
        /// The total, spread basis, method, pricing, amount and percent are nullable, so "not set"
        /// can be told apart from 0.
        /// </summary>
        [SqlColumnNameProperty("GesamtBetragEW")]
        public decimal? GesamtBetragEw { get; set; }
        public decimal? UmlageBasis { get; set; }
        
        [SqlColumnNameProperty("UmlageBasisME")]
        public string UmlageBasisMe { get; set; }
        public Int16? Umlageverfahren { get; set; }
        public Int16? Preisfindung { get; set; }
        public decimal? Betrag { get; set; }
        public decimal? Prozentsatz { get; set; }
        public string Kreditor { get; set; }
        public string Sachkonto { get; set; }
        public string Gegenkonto { get; set; }
        public string Mengeneinheit { get; set; }
        public bool IstManuell { get; set; }
        public bool IstEinzelpreisManuell { get; set; }
        public bool IstGesamtBetragManuell { get; set; }
        public bool MitRueckstellung { get; set; }
        /// <summary>
        /// RueckstellungID is a plain int, unlike the nullable reference IDs below, so no deferral
        /// shows as 0.
        /// </summary>
        [SqlColumnNameProperty("RueckstellungID")]
        public int RueckstellungId { get; set; }
        public int FibuTan { get; set; }
        public Int16? Prioritaet { get; set; }
        [SqlColumnNameProperty("MindestgewichtVE")]
        public decimal? MindestgewichtVe { get; set; }

        public Int16? Preiseinheit { get; set; }

        public string ReferenzTyp { get; set; }
        /// <summary>
        /// The reference IDs are nullable, so a row can carry no reference at all.
        /// </summary>
        [SqlColumnNameProperty("ReferenzBelID")]
        public int? ReferenzBelId { get; set; }
        [SqlColumnNameProperty("ReferenzBelPosID")]
        public int? ReferenzBelPosId { get; set; }
        [SqlColumnNameProperty("ReferenzID")]
        public int? ReferenzId { get; set; }
        public string ReferenzBelegnummer { get; set; }
        public string ReferenzText { get; set; }
        /// <summary>
        /// The stored value is read into the ZusatzkostenZuordnungsarten enum from ZkEnum.
        /// </summary>
        public ZkEnum.ZusatzkostenZuordnungsarten Zuordnungsart { get; set; }
        public string Rechnungskostenart { get; set; }
        public bool IstGeloescht { get; set; }
    }
}
