/*
 * Maps a row of abaMdeArbeitsplaetze, keyed by Mandant and Arbeitsplatz, with a non-null Matchcode
 * that defaults to the empty string and an Aktiv flag.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeArbeitsplaetze")]
    public class MdeArbeitsplatzItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Arbeitsplatz { get; set; } = "";
        
        public string Matchcode { get; set; } = "";
        
        public short Aktiv { get; set; }
        /// <summary>
        /// True only when Aktiv is -1.
        /// </summary>
        [SqlIgnoreProperty]
        public bool AktivBool { get => (Aktiv == -1); set {if (value == true) Aktiv = -1; else Aktiv = 0;}}

        public MdeArbeitsplatzItem Clone()
        {
            return (MdeArbeitsplatzItem)MemberwiseClone();
        }
    }
}
