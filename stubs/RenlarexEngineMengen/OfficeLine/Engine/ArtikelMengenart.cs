// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Engine.ArtikelMengenart: the quantity unit of an article
// a quantity is given in. The host knows each unit under several names; they share a value.
namespace Renlarex.OfficeLine.Engine
{
    public enum ArtikelMengenart
    {
        Basismengeneinheit = 0,
        Basis = Basismengeneinheit,
        // the name 171 gives it
        Basisart = Basismengeneinheit,
        LagerMengeneinheit = 1,
        Lager = LagerMengeneinheit,
        LagerMengenart = LagerMengeneinheit,
        Bestand = LagerMengeneinheit,
        Lagerbestandsmenge = LagerMengeneinheit,
        VerpackungsMengeneinheit = 2,
        VK = VerpackungsMengeneinheit,
        VerpackungsMengeneinheitVK = 3,
        VPVK = VerpackungsMengeneinheitVK,
        // names of the MDE position (015)
        ArtikelMengenartBasis = Basismengeneinheit,
        ArtikelMengenartLager = LagerMengeneinheit,
        ArtikelMengenartVerkauf = VerpackungsMengeneinheit,
        ArtikelMengenartVerpackungVK = VerpackungsMengeneinheitVK,
        ArtikelMengenartBasismengenEinheit = Basismengeneinheit,
        Basismenge = Basismengeneinheit,
        Einzelmenge = Basismengeneinheit,
        ArtikelMengenartLagermengenEinheit = LagerMengeneinheit,
        Lagereinheit = LagerMengeneinheit,
        Lagermenge = LagerMengeneinheit,
        ArtikelMengenartHandelMengeneinheit = VerpackungsMengeneinheit,
        ArtikelMengenartHandelsMenge = VerpackungsMengeneinheit,
        Handelsmengeneinheit = VerpackungsMengeneinheit,
        Handelsmenge = VerpackungsMengeneinheit,
        Handel = VerpackungsMengeneinheit,
        Handels = VerpackungsMengeneinheit,
        Auslieferung = VerpackungsMengeneinheit,
        ArtikelMengenartVerkaufsverpackungsEinheit = VerpackungsMengeneinheitVK,
        ArtikelMengenartVerpackungsMenge = VerpackungsMengeneinheitVK,
        Verkaufsverpackungsmengeneinheit = VerpackungsMengeneinheitVK,
        Verpackungsmenge = VerpackungsMengeneinheitVK,
        Verpackung = VerpackungsMengeneinheitVK,
        Verpackungs = VerpackungsMengeneinheitVK,
        // the packing levels an MDE position is read in (MdeBeleg): single packing, double packing
        Einzelverpackung = LagerMengeneinheit,
        Doppelverpackung = VerpackungsMengeneinheit,
        // names of the pallet positions (019): base, stock, sales and sales packing unit; a stock movement counts in stock units
        StammME = Basismengeneinheit,
        LMEmengenart = LagerMengeneinheit,
        Lagerbewegung = LagerMengeneinheit,
        VKmengenart = VerpackungsMengeneinheit,
        VPmengenart = VerpackungsMengeneinheitVK,
        // names of the MDE release (015): the sales packing unit (its quantity keeps the sales decimals); the stock unit
        // counted with the stock decimals, a kind of its own beside the stock unit
        VKBasis = VerpackungsMengeneinheitVK,
        Lagermengeneinheit_nachkommastelllen = 4,
        // further names of 019 (pallet kom positions, abaIFA): the piece count is the base unit
        Verkaufsmengeneinheit = VerpackungsMengeneinheit,
        VerpackungseinheitVK = VerpackungsMengeneinheitVK,
        Handelsmengen = VerpackungsMengeneinheit,
        Artikelmengenart_Stueckzahl = Basismengeneinheit,
        // name of 021 (internal production orders): the unit a production order counts in, its stock unit
        OF = LagerMengeneinheit,
        // name of 181: the quantity of a stock position as booked, in the stock unit
        Realmenge = LagerMengeneinheit,
        // name of 140 (batch print): the trade unit of a document position, compared with the position's Mengenart
        // (Renlarex.OfficeLine.Data.Entities.ArtikelMengenart.Handelsmengenart = 1)
        Handelseinheit = 1,
        // names of the pallet label job (151): the unit a production order's target quantity is counted in
        MengeBasis = Basismengeneinheit,
        MengeLagerUmrechnung = LagerMengeneinheit,
        MengeVerkaufsumrechnung = VerpackungsMengeneinheit,
        MengeVerpackungsumrechnung = VerpackungsMengeneinheitVK
    }
}
