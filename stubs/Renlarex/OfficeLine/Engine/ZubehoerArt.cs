// Stand-in for the Renlarex host: whether an accessory link (ELBELORArtikelZubehoer) names an item or a group (Renlarex.OfficeLine.Engine.ZubehoerArt).
namespace Renlarex.OfficeLine.Engine
{
    public enum ZubehoerArt : short
    {
        Artikel = 0,
        Gruppe = 1
    }
}
