/*
 * Holds a row of abaMdeArbeitsplaetze keyed by Mandant and Arbeitsplatz, with a Matchcode and an
 * Aktiv flag that AktivBool reads and writes.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeArbeitsplaetze")]
    public class MdeArbeitsplatzItem
    {
        [Key]
        public short Mandant { get; set; } = 0;
        [Key]
        public string Arbeitsplatz { get; set; } = "";
        public string Matchcode { get; set; } = "";
        public short Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool
        {
            // -1 means true and 0 means false; the setter never writes any other value.
            get => Aktiv == -1;
            set
            {
                if (value)
                    Aktiv = -1;
                else Aktiv = 0;
            }
        }

        public MdeArbeitsplatzItem Clone() => (MdeArbeitsplatzItem)MemberwiseClone();
    }
}
