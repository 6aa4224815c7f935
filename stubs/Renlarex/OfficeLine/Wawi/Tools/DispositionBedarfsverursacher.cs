// Stand-in for the Renlarex host: the kind of a demand originator of the disposition; the feedback engine stores and
// reads it as a number (Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum DispositionBedarfsverursacher : short
    {
        None = 0,
        Kundenauftragposition = 1,
        VerkaufsBeleg = Kundenauftragposition,
        FertigungsauftragPosition = 2,
        EkBedarf = 3,
        Einkauf = EkBedarf,
        Fertigung = FertigungsauftragPosition,
        Bestellposition = 4,
        // names of 074 (MdeBuildAbf: causes of purchase positions)
        Freibedarf = EkBedarf,
        Fertigungsbedarf = FertigungsauftragPosition,
        // names of the availability (101): a sales line (Beleg, Position, Fertigungsauftrag: the line a production order
        // covers), the material line of a production order, no document (stock reorder)
        Beleg = Kundenauftragposition,
        Position = Kundenauftragposition,
        Fertigungsauftrag = Kundenauftragposition,
        FaBelegeMaterial = FertigungsauftragPosition,
        Artikel = None,
        // names of the availability check (101): an order of the ERP (sales), a production order
        BestellungErp = Kundenauftragposition,
        PPSAuftrag = FertigungsauftragPosition,
        // name of 078 (an online production order without a cause)
        Leer = None,
        // names of 151 (pallet label job of a production order): the production order's own default, and an order
        // that may stand for a customer order
        ProduktionsAuftrag = FertigungsauftragPosition,
        z_Fa_kann_KVR_sein = 5
    }
}
