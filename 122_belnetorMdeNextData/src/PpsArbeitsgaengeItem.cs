/*
 * Holds one production work step with its number, client, descriptions, match code and an active
 * flag. AktivBool exposes that flag as a boolean.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public class PpsArbeitsgaengeItem
    {
        public string Arbeitsgangnummer { get; set; }
        public short Mandant { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Matchcode { get; set; }
        public short Aktiv { get; set; }
        [SqlIgnoreProperty()]
        public bool AktivBool
        {
            // Aktiv -1 means active. Any other value reads as inactive, and setting false stores
            // 0.
            get => Aktiv == -1;
            set { if (value) Aktiv = -1; else Aktiv = 0;}
        }

    }
}
