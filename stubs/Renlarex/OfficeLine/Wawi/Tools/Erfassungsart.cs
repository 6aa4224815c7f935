// Stand-in for the Renlarex host: Erfassungsart (Renlarex.OfficeLine.Wawi.Tools).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Erfassungsart
    {
        Verkauf = 4000,
        Einkauf = 4100,
        VK = Verkauf,
        EK = Einkauf,
        Bestellung = Einkauf,
        eaLieferscheinVK = Verkauf,
        KHKVK = Verkauf,
        KHKEK = Einkauf,
        // Framework-contract confirmations (036) are documents of the sales/purchase tables.
        RahmenauftragsbestaetigungVK = Verkauf,
        RahmenauftragsbestaetigungEK = Einkauf,
    }
}
