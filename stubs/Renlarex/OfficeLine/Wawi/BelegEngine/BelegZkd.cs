// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegZkd: a payment term (Zahlungskondition) of a document.
// Only the members the project reads and writes; they hold what is set.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZkd
    {
        public decimal Betrag { get; set; }
        public short EKAzv { get; set; }
        public System.DateTime Faelligkeit { get; set; }
        public short Inkassoart { get; set; }
        public bool IstStandard { get; set; }
        public string KreditkartenGenehmigung { get; set; } = string.Empty;
        public string KreditkartenGesellschaft { get; set; } = string.Empty;
        public System.DateTime KreditkartenGueltigkeit { get; set; }
        public string KreditkartenInhaber { get; set; } = string.Empty;
        public string KreditkartenNummer { get; set; } = string.Empty;
        public short Nettobedingung { get; set; }
        public decimal SkontoProzent1 { get; set; }
        public decimal SkontoProzent2 { get; set; }
        public short Skontobedingung1 { get; set; }
        public short Skontobedingung2 { get; set; }
        public string Zkd { get; set; } = string.Empty;
    }
}
