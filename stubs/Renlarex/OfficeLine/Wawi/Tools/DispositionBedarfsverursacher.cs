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
        Fertigungsbedarf = FertigungsauftragPosition
    }
}
