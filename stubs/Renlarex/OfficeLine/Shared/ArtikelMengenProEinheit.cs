// Stand-in for the Renlarex host: one quantity expressed in the base, trade and packaging unit of an article
// (Renlarex.OfficeLine.Shared.ArtikelMengenProEinheit, result of ArtikelMengen.Calculate).
namespace Renlarex.OfficeLine.Shared
{
    public class ArtikelMengenProEinheit
    {
        public decimal MengeBasis { get; set; }
        public decimal MengeHandel { get; set; }
        public decimal MengeVerpackung { get; set; }
    }
}
