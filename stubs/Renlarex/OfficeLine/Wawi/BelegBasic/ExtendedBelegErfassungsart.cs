// Stand-in for the Renlarex host enum ExtendedBelegErfassungsart (015 SqlMdeBelegConverter): capture kinds compared with
// Beleg.Erfassungsart; values of Tools.Erfassungsart (the settings row's Typ is that number: 4100 / 4000).
namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public enum ExtendedBelegErfassungsart
    {
        BestellungVK = Tools.Erfassungsart.Einkauf,
        Auftrag = Tools.Erfassungsart.Verkauf
    }
}
