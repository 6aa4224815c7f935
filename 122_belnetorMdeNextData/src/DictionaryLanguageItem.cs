/*
 * Holds the Uebersetzung of one AusdruckID in one Sprache as a row of abaDictionaryLanguages,
 * keyed by those two properties.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaDictionaryLanguages")]
    public class DictionaryLanguageItem
    {
        [Key]
        public int AusdruckID { get; set; } = 0;
        [Key]
        public string Sprache { get; set; } = "";
        public string Uebersetzung { get; set; }

        public DictionaryLanguageItem Clone() => (DictionaryLanguageItem)MemberwiseClone();
    }
}
