/*
 * Represents a row of abaDictionary keyed by ID and Ausdruck, with a list of
 * DictionaryLanguageItem objects attached in LanguageItems.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaDictionary")]
    public class DictionaryItem
    {
        [Key]
        public int ID { get; set; } = 0;
        [Key]
        public string Ausdruck { get; set; } = "";
        [SqlIgnoreProperty]
        public List<DictionaryLanguageItem> LanguageItems { get; set; } = new List<DictionaryLanguageItem>();

        /// <summary>
        /// Shallow copy: the clone and the original share one LanguageItems list, so adding an
        /// entry through one shows up in both.
        /// </summary>
        public DictionaryItem Clone() => (DictionaryItem)MemberwiseClone();
    }
}
