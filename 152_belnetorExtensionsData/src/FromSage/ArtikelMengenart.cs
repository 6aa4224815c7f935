namespace belnetor.Extensions.Data.FromSage
{
    public enum ArtikelMengenart : short
    {
        Undefined = -1,
        Basis = 0,
        Handel = 1,
        Verpackung = 2,
        Lager = 3,
        // Other names the callers use for the same kinds.
        B_Basismengeneinheit = Basis,
        Verkauf = Handel,
        V_Verkaufseinheit = Handel,
        VerkaufsVerpackung = Verpackung,
        P_Preiseinheit = Verpackung,
        B_LagerEinheit = Lager,
        // Quantity converted to the stock unit (a document type without a kind, -1, uses it).
        Umrechnen = Lager,
        // names the app's builders and views use
        Undefiniert = Undefined,
        hmaLSMMNichtDefiniert = Undefined,
        ArtikelMengenartNichteVonBetriebswirtschaftlichemInteresse = Undefined,
        None = Basis,
        Null = Basis,
        NotUsed = Basis,
        EinheitBasis = Basis,
        EinheitVK = Handel,
        Versandmenge = Handel,
        EinheitKunde = Verpackung,
        Staffel = Verpackung,
        EinheitLager = Lager,
        Lagermenge = Lager,
        Lagereinheit = Lager,
        // the kinds the builders put in place of an undefined one: stock unit, as the server does
        Frei = Lager,
        hmaLSMMSachmengen = Lager,
        ArtikelMengeartAbbuchung = Lager,
        Auftrag = Lager,
        Kauf = Lager,
        Varchar = Lager
    }
}
