namespace belnetor.Mde.Next
{
    /// <summary>Schritt der Zeitrückmeldung je Fertigungsauftrag.</summary>
    public enum ZeitRmMode { New, Start, PauseOrEnd, Admin }

    public enum ZeitErfassungMode { Start, Ruesten, Ende }

    public enum PpsZeitSelectFaMode { Stammdaten, Erfasst, Mengenkorrektur, Ende }

    // the page opens in "scan" (the captured list) or "search" (the stock list); its tabs name the same lists
    public enum SeriennummernMode { Bestand, Erfasst, Scannen = Erfasst, Suchen = Bestand }

    public enum CollieErfassungMode { UnlimitedSelf, UnlimitedCharge, UnlimitedSeriennummer, Charge, Seriennummer }

    public enum CollieErfassungMengeMode { Artikelbestand, Umrechnung }
}

namespace belnetor.Mde.Next.Views
{
    public enum BildMode { Position, Beleg, Artikel, Ladungsträger }
}
