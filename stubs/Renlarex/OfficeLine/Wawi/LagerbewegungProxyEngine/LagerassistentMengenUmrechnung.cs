// Stand-in for the Renlarex host: the unit conversion of the stock assistant (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine):
// the unit kind entered, decimals and factors of the base, stock and sales/purchase units.
namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class LagerassistentMengenUmrechnung
    {
        /// <summary>The quantity kind entered: a Renlarex.OfficeLine.Engine.ArtikelMengenart, whose stand-in stands in an
        /// assembly of its own (stubs/RenlarexEngineMengen) that this one does not reference.</summary>
        public System.Enum MengeArt { get; set; }
        public short DezimalstellenBME { get; set; }
        public short DezimalstellenLME { get; set; }
        public decimal MengenumrechnungLager2Basis { get; set; }
        public short DezimalstellenVkEk { get; set; }
        public decimal MengenumrechnungVkEk2Basis { get; set; }
        public string MengeneinheitErfassung { get; set; }
    }
}
