/*
 * Entity for ELBELORKontokorrent with user-defined fields, keyed by Kto and Mandant, holding
 * account kind, matchcode, optional address number, group, representative, invoice recipient and
 * price and discount lists; IstGesperrt and Aktiv each get a Boolean wrapper marked
 * SqlIgnoreProperty.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("ELBELORKontokorrent", "Kontokorrent")]
    public class KontokorrentItem : belnetor.Data.UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Kontokorrent";

        [belnetor.Data.KeyAttribute()]
		public string Kto { get; set; } = "";
		public string KtoArt { get; set; }
        [belnetor.Data.KeyAttribute()]
        public Int16 Mandant { get; set; }
		/// <summary>
		/// Matchcode starts as an empty string although it is not a key, while KtoArt and the other
		/// strings start null.
		/// </summary>
		public string Matchcode { get; set; } = "";
		public Int32? Adresse { get; set; }
        public string Gruppe { get; set; }
        public string Vertreter { get; set; }
        public string Rechnungsempfaenger { get; set; }
        public Int16 IstGesperrt { get; set; }
        
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean IstGesperrtBool
        {
            // Only -1 reads true and the setter writes -1 or 0; AktivBool follows the same rule.
            get { return this.IstGesperrt == -1; }
            set { this.IstGesperrt = (value ? (short)-1 : (short)0); }
        }

        public Int32 Preisliste { get; set; }
        public Int32 Rabattliste { get; set; }
        public Int16 Aktiv { get; set; }
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean AktivBool
        {
            get { return this.Aktiv == -1; }
            set { this.Aktiv = (value ? (short)-1 : (short)0); }
        }

        public KontokorrentItem Clone()
        {
            return (KontokorrentItem)(this.MemberwiseClone());
        }
    }
}
