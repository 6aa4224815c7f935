// Stand-in for the Renlarex host: the entity set MainDevice.Entities.PreislistenArtikel (ELBELORPreislistenArtikel),
// with the host's GetListByPreislisten(Mandant, ListeID, readUncommitted) (057).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PreislistenArtikelTable : EntityTable<PreislistenArtikelItem>
    {
        public PreislistenArtikelTable(GenericDevice device) : base(device, "ELBELORPreislistenArtikel", "ID", "Mandant") { }

        public System.Collections.Generic.List<PreislistenArtikelItem> GetListByPreislisten(short mandant, int listeId, bool readUncommitted)
        {
            var clause = new QueryParameterList();
            clause.AddClauseParameter("Mandant", mandant);
            clause.AddClauseParameter("ListeID", listeId);
            return GetList(clause);
        }
    }
}
