// Own type the first commit names but does not hold: one file prepared for a queued document (ErwDruckBelege.Dokumente),
// copied from its source into the print or mail temp folder by ErwDruckDocumentHelper.AddDocuments.
namespace belnetor.Sage100.Wawi.ErwDruck
{
    public class ErwDruckBelegeDocument
    {
        public int ID { get; set; }
        public string Drucker { get; set; }
        public DokumentModus Modus { get; set; }
        public string Quelldatei { get; set; }
        public string Zieldatei { get; set; }
        public bool IstEmailEinzelversand { get; set; }
        public string EmailAdresseEmpfaenger { get; set; }
        public decimal Size { get; set; }
    }
}
