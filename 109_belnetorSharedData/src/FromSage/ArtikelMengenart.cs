namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// Quantity kind of an article (values as belnetor.Data.ArtikelMengenart); aliases name the same kind.
    /// </summary>
    public enum ArtikelMengenart : short
    {
        Undefined = -1,
        Basismenge = 0,
        Basis = Basismenge,
        BasisME = Basismenge,
        Basismengeneinheit = Basismenge,
        Basismaßeinheit = Basismenge,
        Basiseinheit = Basismenge,
        // the unit the stock is kept in (032 counts inventory in it; 097 lists it beside Lagereinheit)
        Bestandseinheit = Basismenge,
        Verkaufsmenge = 1,
        Verkauf = Verkaufsmenge,
        VkMenge = Verkaufsmenge,
        Verkaufsmengeneinheit = Verkaufsmenge,
        Handel = Verkaufsmenge,
        Handelsmenge = Verkaufsmenge,
        Handelsmengeneinheit = Verkaufsmenge,
        Verpackungsmenge = 2,
        Verpackung = Verpackungsmenge,
        VpMenge = Verpackungsmenge,
        Verpackungseinheit = Verpackungsmenge,
        Verpackungsmengeneinheit = Verpackungsmenge,
        Verpackungsmengenart = Verpackungsmenge,
        Verpackungseinheitmengeneinheit = Verpackungsmenge,
        Lagermenge = 3,
        Lager = Lagermenge,
        Lagereinheit = Lagermenge,
        Lagermengeneinheit = Lagermenge,
        Einkaufsmenge = 4,
        AK_mengeneinheit = Einkaufsmenge,
        // names of the pallet code (026)
        Verkaufsmaßeinheit = Verkaufsmenge,
        Vertriebspackungsmaßeinheit = Verpackungsmenge,
        Lagermaßeinheit = Lagermenge,
        // name of the pallet feedback (019): a stock movement counts in stock units
        Lagerbewegung = Lagermenge,
        Nichts = Undefined,
        Artikelmengeart_Unbekannt = Undefined,
        Artikelmengeart_Verpackungseinheit = Verpackungsmenge,
        // names of the disposition engines (052): production orders count in the stock unit, framework
        // contracts in the sales unit
        Fertigung = Lagermenge,
        RahmenVK = Verkaufsmenge,
        // names of the reservations (037), which keep their quantities in the stock unit
        Standard = Lagermenge,
        Erfassung = Lagermenge,
        LagerVKPreis = Lagermenge,
        Lagerplaetze = Lagermenge,
        Versand = Lagermenge,
        BasisMenge = Basismenge,
        UZ = Lagermenge,
        // name of the production completion check (084): a feedback's quantity, entered in the stock unit
        InMengeneinheit = Lagermenge,
        // names of the labelling (090): the trade unit of a shipping unit counts in the stock unit
        BasisEinheit = Basismenge,
        VerkaufsEinheit = Verkaufsmenge,
        VerpackungsEinheit = Verpackungsmenge,
        Handelseinheit = Lagermenge,
        // names of the MDE builders (074): not set, the article's (trade) unit, the base unit; production orders
        // are ordered in the stock unit
        Unbekannt = Undefined,
        ArtikelMengeneinheit = Verkaufsmenge,
        ATMENGEBASIS = Basismenge,
        Bestellmenge = Lagermenge,
        // name of the availability check (101): the need of a production order position, in the stock unit
        Bedarfsmenge = Lagermenge,
        // names of the MDE pallets (078): production orders and reservations count in the stock unit
        EINHEIT = Lagermenge,
        OE = Lagermenge,
        // name of the MDE converter (015): the stock quantity of a storage place
        MengeLager = Lagermenge,
        // name of the MDE release (075): the stock unit of a picking-store movement
        lagerbewegung = Lagermenge,
        // name of the reservation release (017): a production order position's quantity, in the stock unit
        MengeBasis = Lagermenge,
        // names of the pallet screens (097): the trade quantity of a shipping-unit position in the base, sales,
        // packaging unit; a quantity in sales units converted with the sales factor; an individual trade unit; the
        // pallet master screen's names (Undefiniert, Packstueck: the trade unit, Verbrauchereinheit: the consumer unit)
        Eher_Basismenge_kleiner_3 = Basismenge,
        EVK = Verkaufsmenge,
        EVP = Verpackungsmenge,
        VK_Verpackungseinheit_Menge = Verpackungsmenge,
        Individuell = 5,
        Verkaufsmenge_Umgerechnet_BME = 6,
        Undefiniert = Undefined,
        Packstueck = Verkaufsmenge,
        Verbrauchereinheit = 7
    }
}
