// Stand-in for the Renlarex host: an account of the accounting (Renlarex.OfficeLine.Engine.Konto): number, kind
// (KtoArt: S, D, K …) and the preset the booking matrix (ELBELORBuchungsmatrix) is keyed by.
namespace Renlarex.OfficeLine.Engine
{
    public class Konto
    {
        public string Kontonummer { get; set; }
        public string Bezeichnung { get; set; }
        public string Art { get; set; }
        public string Preset { get; set; }
        public KontoType Typ { get; set; }
    }
}
