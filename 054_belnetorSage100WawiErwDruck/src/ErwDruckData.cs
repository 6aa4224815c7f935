namespace belnetor.Sage100.Wawi.ErwDruck
{
    /// <summary>
    /// Konfigurierter Dateneintrag zu einem Dokument
    /// </summary>
    public class ErwDruckDataDocumentConfig
    {
        /// <summary>
        /// Datensatz ID
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// Mandant
        /// </summary>
        public short Mandant { get; set; }
        /// <summary>
        /// GrundlagenID
        /// </summary>
        public int GrundlagenID { get; set; }
        /// <summary>
        /// Datenherkunft
        /// </summary>
        public DokumentHerkunftstyp Herkunftstyp { get; set; }
        /// <summary>
        /// Name
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Selektion
        /// </summary>
        public DokumentSelektion Selektion { get; set; }
        /// <summary>
        /// Speicherort
        /// </summary>
        public string Quellpfad { get; set; }
        /// <summary>
        /// Trennmodus
        /// </summary>
        public string QuellpfadTrennzeichen { get; set; }
        /// <summary>
        /// Der im Druckjob ermittelte Modus
        /// </summary>
        public DokumentModus Modus { get; set; }
        /// <summary>
        /// Der Zieldrucker
        /// </summary>
        public string Drucker { get; set; }
        /// <summary>
        /// Soll bei einem E-Mail Versand und der Verwendung von PDF Einzeldokument ein neues Mail für jedes PDF erstellt werden
        /// </summary>
        public bool IstEmailEinzelversand { get; set; }
        /// <summary>
        /// E-Mail Adresse des Empfängers
        /// </summary>
        public string EmailAdresseEmpfaenger { get; set; }
    }

    /// <summary>
    /// Benutzerkonfiguration für E-Mail Versand (Empfänger zu Benutzer)
    /// </summary>
    public class ErwDruckDataUserConfig
    {
        /// <summary>
        /// Datensatz ID
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// Mandant
        /// </summary>
        public short Mandant { get; set; }
        /// <summary>
        /// KundenID
        /// </summary>
        public int GrundlagenID { get; set; }
        /// <summary>
        /// Sage 100 Benutzername
        /// </summary>
        public string Benutzer { get; set; }
        /// <summary>
        /// E-Mail Adresse des Empfängers
        /// </summary>
        public string EmailAdresseEmpfaenger { get; set; }
    }
}
