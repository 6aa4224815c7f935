// Stand-in for the Renlarex host: the quantity kind of a document position (Renlarex.OfficeLine.Data.Entities.ArtikelMengenart);
// values as belnetor.Shared.FromSage.ArtikelMengenart, which the code casts into it.
namespace Renlarex.OfficeLine.Data.Entities
{
    public enum ArtikelMengenart : short
    {
        Basismengenart = 0,
        Handelsmengenart = 1,
        // a quantity entered in the sales (trade) unit
        Menge = Handelsmengenart,
        Verpackungsmengenart = 2,
        Lagermengenart = 3,
        // the supplier's order unit set as trade unit of a purchase position (056)
        Kommunikation = 4,
        // names the EDIFACT tools (013) use
        ArtikelmengeExtern = -1,
        ArtikelmengeBasismengeneinheit = Basismengenart,
        ArtikelmengeHandelsmengeneinheit = Handelsmengenart,
        ArtikelmengeVkVerpackungsmengeneinheit = Verpackungsmengenart,
        ArtikelmengeLagermengeneinheit = Lagermengenart,
        Ohne = Basismengenart,
        BasisME = Basismengenart,
        Verkaufsmengeneinheit = Handelsmengenart,
        Verpackung = Verpackungsmengenart,
        // names used by the price entry (057) and trade kits (048); Alle: a price valid for every kind
        Basismenge = Basismengenart,
        Handelsmenge = Handelsmengenart,
        Verpackungsmenge = Verpackungsmengenart,
        Alle = -1,
        // names of the trade kits (115)
        Artikelmengeart_Unbekannt = Alle,
        Artikelmengeart_Basiseinheit = Basismengenart,
        Artikelmengeart_Handelseinheit = Handelsmengenart,
        Artikelmengeart_Verpackungseinheit = Verpackungsmengenart,
        // short names 066 uses (Renlarex.OfficeLine.Engine.ArtikelMengenart there)
        Basis = Basismengenart,
        Handel = Handelsmengenart,
        // purchase quantity kind of purchase positions (052)
        Einkaufsmenge = 4,
        // the sales unit as the reservation capture (043) names it
        VK = Handelsmengenart,
        // names of the MDE builders (074); the article's unit (Mengeneinheit) is the trade unit
        Lagermengeneinheit = Lagermengenart,
        Handelsmengeneinheit = Handelsmengenart,
        Verpackungsmengeneinheit = Verpackungsmengenart,
        ArtikelMengeneinheit = Handelsmengenart,
        // names of the availability check (101)
        Basismengeneinheit = Basismengenart,
        HandelsEinheit = Handelsmengenart,
        VerpackungsEinheit = Verpackungsmengenart,
        // the stock unit, as the availability handler (102) asks for the stock (batch) manager
        Bestand = Lagermengenart,
        // old interop names of the MDE release (015): price (sales), packing and stock unit; the special kind is the
        // unit the quantity is counted in without conversion (base)
        aoPreisME = Handelsmengenart,
        aoUmPackME = Verpackungsmengenart,
        aoLagerME = Lagermengenart,
        aoSonderMEart = Basismengenart,
        // names of 140's batch print: base, trade and sales packing unit
        HandelsME = Handelsmengenart,
        VerkaufsVPME = Verpackungsmengenart
    }
}
