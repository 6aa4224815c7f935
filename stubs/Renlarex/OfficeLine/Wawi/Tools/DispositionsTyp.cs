// Stand-in for the Renlarex host: the kind of a disposition line (Renlarex.OfficeLine.Wawi.Tools.DispositionsTyp).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum DispositionsTyp
    {
        Reservierung = 1, Bestelldisposition = 2, Fertigungsauftrag = 80,
        // the kinds of reservation that 037 keeps (sales order, production order and its stock withdrawal 70/80, purchase
        // order, feedback, planning, picking)
        Kundenauftrag = 3, Vk = Kundenauftrag, Abfall = Kundenauftrag, AktiverAuftrag = Kundenauftrag, Automatisch = Kundenauftrag,
        Fertigung = Fertigungsauftrag, produktion = Fertigungsauftrag, Prod = Fertigungsauftrag,
        Bestellung = Bestelldisposition, AktEinkAuftrag = Bestelldisposition,
        PpsRueckmeldung = 81, Disposition = 82, Verkaufskommissionierung = 83, Lagerentnahme = 70,
        // demand and stock lines (043)
        Bedarf = 85, Bestand = 86,
        // the kinds the reservation proxy (042) hands on: none, total debit, replenishment, reserve, ordered reserve
        Nichts = 0, Abbuchung = 87, Nachschub = Fertigungsauftrag, Reserve = 88, BestellteReserve = 90,
        // names of the MDE pallets (078): a customer's reservation; the pallet reservations an MDE document makes again for
        // its reference document and the ones it makes itself (078 deletes both kinds, so they stay distinct)
        Kunde = Kundenauftrag, WARESRSVOFADCH = 91, WARESRSVMDE = 92,
        // name of the MDE reservations (015): a production order
        ProdAuftrag = Fertigungsauftrag
    }
}
