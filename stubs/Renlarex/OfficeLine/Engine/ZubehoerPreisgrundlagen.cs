// Stand-in for the Renlarex host: where the price of an accessory line comes from (ELBELORArtikelZubehoer.Preisgrundlagen;
// Renlarex.OfficeLine.Engine.ZubehoerPreisgrundlagen).
namespace Renlarex.OfficeLine.Engine
{
    public enum ZubehoerPreisgrundlagen : short
    {
        Unknown = 0,
        Manuell = 1,
        Preisliste = 2,
        Kundenspezifisch = 3
    }
}
