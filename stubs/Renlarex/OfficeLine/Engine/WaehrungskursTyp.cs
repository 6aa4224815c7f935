// Stand-in for the Renlarex host: the kind of exchange rate asked of a currency (Renlarex.OfficeLine.Engine.WaehrungskursTyp).
namespace Renlarex.OfficeLine.Engine
{
    public enum WaehrungskursTyp
    {
        Standard = 0,
        Primaer = 1,
        Verkauf = 2,
        Einkauf = 3,
        AktuellesMonatsMittel = 4,
        // names of the MDE build engines (015): the document's rate for its period
        Beleg = Standard,
        Euro = Standard
    }
}
