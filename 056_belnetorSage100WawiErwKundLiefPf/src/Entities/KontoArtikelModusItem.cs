/*
 * Data row for one rule mode per mandant, holding its label, entry and mode permissions, rights
 * use, active flag and row timestamp.
 */
namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities
{
    public class KontoArtikelModusItem
    {
        public short Mandant { get; set; }
        public short Modus { get; set; }
        public string Bezeichnung { get; set; }
        public bool ErfassungZulaessig { get; set; }
        public short? ModusZulaessig { get; set; }
        public bool MitBerechtigungen { get; set; }

        public bool Aktiv { get; set; }

        public byte[] Timestamp { get; set; }

    }
}
