/*
 * Immutable value holder for one additional cost taken from a framework contract. Cost type, fixed
 * amount and percentage are set once in the constructor and exposed read-only, without validation.
 */
namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class RahmenvertragZusatzkostenItem
{
    private readonly string _kostenart;
    private readonly decimal _betrag;
    private readonly decimal _prozentsatz;

    public RahmenvertragZusatzkostenItem(string kostenart, decimal betrag, decimal prozentsatz)
    {
        _kostenart = kostenart;
        _betrag = betrag;
        _prozentsatz = prozentsatz;
    }

    public string Kostenart => _kostenart;
    public decimal Betrag => _betrag;
    public decimal Prozentsatz => _prozentsatz;
}
