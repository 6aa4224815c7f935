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
        public short Typ { get; set; }
        public short SammelKonto { get; set; }

        /// <summary>Reads the account of the number set; the stand-in keeps the number, the booking checks it when it is saved.</summary>
        public void Read() { }
    }
}
