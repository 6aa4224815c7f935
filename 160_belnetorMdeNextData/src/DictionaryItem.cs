/*
 * Row of abaDictionary keyed by ID and Ausdruck, with a list of DictionaryLanguageItem entries
 * marked SqlIgnoreProperty.
 */
using System;
using System.Collections.Generic;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaDictionary")]
    public class DictionaryItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int32 ID { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Ausdruck { get; set; } = "";

		[belnetor.Data.SqlIgnoreProperty()]
        public List<DictionaryLanguageItem> LanguageItems { get; set; } = new List<DictionaryLanguageItem>();

        /// <summary>
        /// MemberwiseClone is shallow, so the clone shares the same LanguageItems list object with
        /// the original.
        /// </summary>
        public DictionaryItem Clone()
        {
            return (DictionaryItem)(this.MemberwiseClone());
        }
    }
}
