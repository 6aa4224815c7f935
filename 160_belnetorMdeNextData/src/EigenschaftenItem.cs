/*
 * Row of abaEigenschaften keyed by Mandant, Typ, Eigenschaft and Bereich, holding name, value and
 * an optional Datentyp; Cache is a nullable short with a three-state Boolean wrapper.
 */
using System;
using System.Collections.Generic;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaEigenschaften")]
    public class EigenschaftenItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int16 Typ { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int32 Eigenschaft { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Bereich { get; set; } = "";

		public string Bezeichnung { get; set; }
        public string Wert { get; set; }
        public Int16? Datentyp { get; set; }
        public Int16? Cache { get; set; }
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean? CacheBool
        {
            // Null stays null; otherwise only -1 gives true, so Cache 0 or 1 both give false.
            get { return this.Cache == null ? (Boolean?)null : this.Cache == -1; }
            set
            {
                // Setting null clears Cache; true writes -1 and false writes 0.
                if (value == null) this.Cache = null;
                else this.Cache = (short?)(value.GetValueOrDefault() ? (short)-1 : (short)0);
            }
        }

        public EigenschaftenItem Clone()
        {
            return (EigenschaftenItem)(this.MemberwiseClone());
        }

  
    }
}
