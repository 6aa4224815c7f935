namespace belnetor.Mde.Next
{
    /// <summary>Schritt der Zeitrückmeldung je Fertigungsauftrag.</summary>
    public enum ZeitRmMode { New, Start, PauseOrEnd, Admin }

    public enum ZeitErfassungMode { Start, Ruesten, Ende }

    // the batch builder opens the order choice as Mengenkorrektur (nothing recorded yet: the master list) or Ende (the recorded orders)
    public enum PpsZeitSelectFaMode { Stammdaten, Erfasst, Mengenkorrektur = Stammdaten, Ende = Erfasst }

    // the page opens in "scan" (the captured list) or "search" (the stock list); its tabs name the same lists
    public enum SeriennummernMode { Bestand, Erfasst, Scannen = Erfasst, Suchen = Bestand }

    public enum CollieErfassungMode { UnlimitedSelf, UnlimitedCharge, UnlimitedSeriennummer, Charge, Seriennummer }

    public enum CollieErfassungMengeMode { Artikelbestand, Umrechnung }
}

namespace belnetor.Mde.Next.Views
{
    public enum BildMode { Position, Beleg, Artikel, Ladungsträger }
}
