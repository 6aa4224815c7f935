// Stand-in for the Renlarex host: a payment term line (due date, amount) of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegZkd).
using System;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZkd
    {
        public DateTime Faelligkeit { get; set; }
        public decimal Betrag { get; set; }
        public decimal Skonto { get; set; }
        public short EKAzv { get; set; }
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
