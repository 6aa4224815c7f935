// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp: the bill-of-materials kind of an
// article (ELBELORArtikel.Stuecklistentyp).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Stuecklistentyp
    {
        Keine = 0,
        Handelstückliste = 1,
        Handel = Handelstückliste,
        Makrostückliste = 2,
        /// <summary>A resolving bill of material: the stock moves on its component lines.</summary>
        Auflösend = Makrostückliste,
        /// <summary>A production bill of material with its own component lines.</summary>
        Stueckliste = 3,
        Handelsstueckliste = Handelstückliste,
        OptionalZwangsweise = 4,
        StRzGeliefert = 5,
        StRzDynGeliefert = 6,
        // names of the reservations (037): bills with own component lines, the resolving bill, and the last kind
        // handled as a single line
        Eigenstueckliste = Stueckliste,
        VariableStueckliste = Stueckliste,
        Auflosung = Makrostückliste,
        Continue = Handelstückliste,
        // names of the reservation capture (043): variant and kit bills reserve per component
        Variante = Stueckliste,
        Baukasten = Stueckliste,
        // names of the reservation handlers (042)
        LosgroesseErfassen = Stueckliste,
        Variabel = Stueckliste,
        // name of the pallet code (095): a bill whose components are delivered as lines of their own
        StuecklistenreferenzBestandteile = StRzGeliefert,
        // names of the availability (101): the trade bill, the production bill, the resolving component list, the bill
        // whose components are ordered
        HandleStueckliste = Handelstückliste,
        Artikelstueckliste = Stueckliste,
        Kompontenliste = Makrostückliste,
        Bestellstueckliste = OptionalZwangsweise,
        // names of the availability check (101): a production bill of materials, a kitting list
        PpsStueckliste = 7,
        KITTING = 8,
        // a sub-group of a document's parts list, holding its own lines (128)
        Untergruppe = 9,
        // name of the price entry (057): a line whose article is a trade kit, its components priced one by one
        Stuecklistenartikel = Handelstückliste,
        // names of the MDE release (015): main (HSL) and phantom (PSL) lists stay distinct, as its switches list both
        Kein = Keine,
        None = Keine,
        Unbekannt = Keine,
        Normalartikel = Keine,
        Standard = Keine,
        HauptStueckliste = Stueckliste,
        HSL = Stueckliste,
        hauptbaugruppe = Stueckliste,
        Baukastenartikel = Stueckliste,
        PhantomStueckliste = Makrostückliste,
        PSL = Makrostückliste,
        pseudo = Makrostückliste,
        Typ2 = Makrostückliste,
        Parent = Handelstückliste,
        Handelsstuecklistenartikel = Handelstückliste,
        Verkaufsstueckliste = Handelstückliste,
        VertriebStuecklistenkopf = Handelstückliste,
        NetDirektStueckliste = Handelstückliste,
        // names of the pallet module (019): the head line of a parts list; assembly lines and assembly on use
        Stuecklistenkopf = Handelstückliste,
        Baugruppe = Stueckliste,
        Einsatzfallmontage = Stueckliste,
        // name of the MDE sales converter (015): the production bill of materials
        Fertigungsstuecklist = Stueckliste,
        // name of the reservation release (017): a customer's bill with nested component lines, searched like 037's
        // Eigenstueckliste
        KundenKD = Stueckliste,
        // names of the rough production plan (022): the production bill of materials, the production control list
        ProduktionsStueckliste = Stueckliste,
        Produktionsstückliste = Stueckliste,
        Produktionssteuerliste = PpsStueckliste
    }
}
