// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionChargenpflicht: the batch flags
// of a document position (BelegPosition.ChargenPflicht, bits of ELBELORArtikel.Chargenpflicht).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum BelegPositionChargenpflicht : short
    {
        Keine = 0,
        Chargenpflicht = 1,
        Chargengruppe = 2,
        // the batch must fit the customer's analysis characteristics (101 tests this bit)
        OmoChargAnalyse = 4,
        // name of the pallet module (019), which names the enum ChargenPflicht
        ChargenPflichtig = Chargenpflicht
    }
}
