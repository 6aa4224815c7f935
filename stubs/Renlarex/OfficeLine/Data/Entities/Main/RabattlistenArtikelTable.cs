// Stand-in for the Renlarex host: the entity set MainDevice.Entities.RabattlistenArtikel (ELBELORRabattlistenArtikel),
// with the host's GetListByRabattlisten(Mandant, ListeID, readUncommitted) (057).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class RabattlistenArtikelTable : EntityTable<RabattlistenArtikelItem>
    {
        public RabattlistenArtikelTable(GenericDevice device) : base(device, "ELBELORRabattlistenArtikel", "ID", "Mandant") { }

        public System.Collections.Generic.List<RabattlistenArtikelItem> GetListByRabattlisten(short mandant, int listeId, bool readUncommitted)
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Mandant", mandant);
            clause.AddClauseParameter("ListeID", listeId);
            return GetList(clause);
        }
    }
}
