namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    /// <summary>
    /// Master label setup per article, variant and Kto: report, printer, default count and unit
    /// factors.
    /// </summary>
    public class EtikettStammdatenConfig
    {
        public int Id { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Kto { get; set; }
        public string Bericht { get; set; }
        public string Drucker { get; set; }
        /// <summary>
        /// Unit factors are decimal here, while EtikettendruckLagerbestandItem holds Faktor as int.
        /// </summary>
        public decimal Faktor { get; set; }

        /// <summary>
        /// Faktor für Lagerverwaltungseinheit zu Einkauflieferungseinheit. Ist beispielsweise erforderlich, wenn in der NHW-Etikettenmaske Waren aus dem WE (tblWE) gedruckt werde sollen.
        /// </summary>
        public decimal FaktorEK { get; set; }

        /// <summary>
        /// Faktor für Lagerverwaltungseinheit zu Verkauflieferungseinheit. Ist beispielsweise erforderlich, wenn in der NHW-Etikettenmaske Waren aus dem Lieferschein (tblLS) gedruckt werde sollen.
        /// </summary>
        public decimal FaktorVK { get; set; }
        /// <summary>
        /// Faktor für Lagerverwaltungseinheit zu PPS-/Fertigungseinheit. Ist beispielsweise erforderlich, wenn in der NHW-Etikettenmaske Waren aus der PPS-Auftragsanlagemaske, Fertigmeldung gedruckt werden sollen.
        /// </summary>
        public decimal FaktorPPS { get; set; }
        public int Standardanzahl { get; set; }
    }
}
