using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.Inventur
{
    /// <summary>
    /// Hilfsobjekt um Inventur-Eröffnungsbelege mit Vorbelegung zu erzeugen
    /// </summary>
    public class InventurEroeffnungConfig
    {
        /// <summary>
        /// Auswahl der Zählliste
        /// </summary>
        public int ZaehllisteId { get; set; }
        
        /// <summary>
        /// Auswahl des Lagers Von
        /// </summary>
        public string LagerVon { get; set; }

        /// <summary>
        /// Auswahl des Lagers Bis
        /// </summary>
        public string LagerBis { get; set; }

        /// <summary>
        /// Auswahl des Lagerplatzes Von
        /// </summary>
        public string LagerplatzVon { get; set; }

        /// <summary>
        /// Auswahl des Lagerplatzes Bis
        /// </summary>
        public string LagerplatzBis { get; set; }

        /// <summary>
        /// Auswahl der Inventurart
        /// </summary>
        public MdeInventurTyp? MdeInventurmethode { get; set; }

        /// <summary>
        /// Auswahl Nve-Vorbelegung
        /// </summary>
        public bool? MdeInventurBehandlungNVE { get; set; }
    }
}
