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
        KHKVK = Verkauf,
        KHKEK = Einkauf,
        // Framework-contract confirmations (036) are documents of the sales/purchase tables.
        RahmenauftragsbestaetigungVK = Verkauf,
        RahmenauftragsbestaetigungEK = Einkauf,
        // batch costs (050): goods receipts are purchase documents, delivery notes sales documents
        WE = Einkauf,
        Wareneingangsbeleg = Einkauf,
        Lieferschein = Verkauf,
        InternerLieferschein = Verkauf,
    }
}
