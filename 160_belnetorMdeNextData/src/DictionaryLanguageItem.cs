/*
 * Row of abaDictionaryLanguages keyed by AusdruckID and Sprache, holding the Uebersetzung text;
 * Clone returns a shallow MemberwiseClone copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaDictionaryLanguages")]
    public class DictionaryLanguageItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int32 AusdruckID { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Sprache { get; set; } = "";

		public string Uebersetzung { get; set; }

        public DictionaryLanguageItem Clone()
        {
            return (DictionaryLanguageItem)(this.MemberwiseClone());
        }
    }
}
