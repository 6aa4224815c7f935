// Stand-in for the Renlarex host: MainEntities.Gruppen, the groups (ELBELORGruppen) by type, group and company; the
// numeric group (third key) is 0 for text groups and is matched only when it is not 0.
using Renlarex.OfficeLine.Data;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class GruppenTable : EntityTable<GruppenItem>
    {
        public GruppenTable(GenericDevice device) : base(device, "ELBELORGruppen", "Typ", "Gruppe", "Mandant") { }

        public GruppenItem GetItem(int typ, string gruppe, int gruppeInt, short mandant)
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Typ", typ);
            clause.AddClauseParameter("Gruppe", gruppe);
            if (gruppeInt != 0) clause.AddClauseParameter("GruppeInt", gruppeInt);
            clause.AddClauseParameter("Mandant", mandant);
            return GetItem(clause);
        }
    }
}
