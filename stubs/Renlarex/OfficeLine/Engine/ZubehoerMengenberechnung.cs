// Stand-in for the Renlarex host: how the quantity of an accessory line is worked out (ELBELORArtikelZubehoer.Mengenberechnung;
// Renlarex.OfficeLine.Engine.ZubehoerMengenberechnung).
namespace Renlarex.OfficeLine.Engine
{
    public enum ZubehoerMengenberechnung : short
    {
        Unknown = 0,
        Manuell = 1,
        FaktorAufrunden = 2,
        FaktorAbrunden = 3,
        Mengenstaffel = 4,
        Preisstaffel = 5
    }
}
