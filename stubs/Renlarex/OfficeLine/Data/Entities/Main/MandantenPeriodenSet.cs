// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.MandantenPeriodenSet: posting periods of
// ELBELORMandantenPerioden fetched by clause parameters, with their user-defined fields (USER_...).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class MandantenPeriodenSet : List<MandantenPeriodenItem>
    {
        public static MandantenPeriodenSet Fetch(GenericDevice adapter, QueryParameterList parameters)
        {
            var set = new MandantenPeriodenSet();
            var cmd = adapter.GenericConnection.CreateSqlStringCommand("");
            cmd.CommandText = "SELECT p.* FROM ELBELORMandantenPerioden p WHERE " + parameters.ToWhere(cmd, "p") + " ORDER BY p.PeriodeGesamt";
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    var item = new MandantenPeriodenItem();
                    item.Load(r);
                    item.Attach(adapter, "ELBELORMandantenPerioden", new[] { "Mandant", "PeriodeGesamt" });
                    set.Add(item);
                }
            return set;
        }
    }
}
