/*
 * Holds one raw-material entry per client, Ressourcenummer and AuspraegungID with its
 * EinsatzMenge; Checked and Vererbung are left out of SQL mapping, and Vererbung starts as true.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
    public class RohstoffItem
    {
        public short Mandant { get; set; }
        public string Ressourcenummer { get; set; }
        public int AuspraegungID { get; set; }
        public decimal EinsatzMenge { get; set; }

        [SqlIgnoreProperty]
        public bool Checked { get; set; }

        [SqlIgnoreProperty]
        public bool Vererbung { get; set; } = true;
    }
}
