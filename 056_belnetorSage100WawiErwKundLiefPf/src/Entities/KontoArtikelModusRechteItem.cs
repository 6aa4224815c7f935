/*
 * Data row giving one user group read and change rights on a rule mode, with an active flag and
 * timestamp.
 */
namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities
{
    public class KontoArtikelModusRechteItem
    {
        public short Mandant { get; set; }
        public short Modus { get; set; }
        public string BenutzerGruppe { get; set; }
        public bool Lesen { get; set; }
        public bool Aendern { get; set; }

        public bool Aktiv { get; set; }

        public byte[] Timestamp { get; set; }

    }
}
