// Stand-in for the Renlarex host: the tables of MainEntities whose GetList answers the host's typed sets (resource lists
// PpsRessourcenkopf, PpsRessourcenPositionen; batches Chargen; documents VKBelege, EKBelege; articles ArtikelSet, 063).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsRessourcenTable<TItem, TSet> : EntityTable<TItem> where TItem : class, new() where TSet : List<TItem>, new()
    {
        public PpsRessourcenTable(GenericDevice device, string table, params string[] keyColumns) : base(device, table, keyColumns) { }

        public new TSet GetList(QueryParameterList clause)
        {
            var set = new TSet();
            set.AddRange(base.GetList(clause));
            return set;
        }
    }
}
