// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.ELBELORKontokorrent: the table class of the
// accounts (ELBELORKontokorrent); 015 only takes its name (NameOf) for lookups.
namespace Renlarex.OfficeLine.Data.Entities
{
    public class ELBELORKontokorrent
    {
    }
}
