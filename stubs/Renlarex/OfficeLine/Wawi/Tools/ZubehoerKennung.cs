// Stand-in for the Renlarex host: the accessory (Zubehör) flags of a sales position, bit values (Renlarex.OfficeLine.Wawi.Tools.ZubehoerKennung).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ZubehoerKennung
    {
        Keine = 0,
        Ursprungsaktion = 1,
        AktionsEnde = 2,
        Ursprungstext = 4,
        Textposition = 8,
        Dienstleistung = 16,
        Produkt = 32,
        Dokument = 64,
        Downloadarchiv = 128,
        Kommentar = 256,
        KommentarAktionsEnde = 512,
        // names of the purchase accessory lines (048): an accessory line carries bit 16
        NoZubehoer = Keine,
        Zubehoer = 16,
        ZubehoerAnlageaufnahme = 1024,
        // the main article that heads its accessory group
        Gruppe = ZubehoerAnlageaufnahme
    }
}
