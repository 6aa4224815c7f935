// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerplatzbestaendeSet: stock rows of
// ELBELORLagerplatzbestaende fetched by column = value, with their batch and serial-number rows.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerplatzbestaendeSet : List<LagerplatzbestaendeItem>
    {
        public static LagerplatzbestaendeSet Fetch(GenericDevice adapter, QueryParameterList parameters)
        {
            var set = new LagerplatzbestaendeSet();
            var conn = adapter.GenericConnection;
            var cmd = conn.CreateSqlStringCommand("");
            cmd.CommandText = "SELECT b.Mandant, b.BestandsID, b.PlatzID, b.Artikelnummer, b.AuspraegungID, b.Bestand FROM ELBELORLagerplatzbestaende b WHERE " + parameters.ToWhere(cmd, "b") + " ORDER BY b.BestandsID";
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                    set.Add(new LagerplatzbestaendeItem { Mandant = r.GetInt16("Mandant"), BestandsID = r.GetInt32("BestandsID"), PlatzID = r.GetInt32("PlatzID"), Artikelnummer = r.GetString("Artikelnummer"), AuspraegungID = r.GetInt32("AuspraegungID"), Bestand = r.GetDecimal("Bestand") });
            foreach (var item in set)
            {
                var c = conn.CreateSqlStringCommand("SELECT BestandsID, Charge, Menge FROM ELBELORLagerplatzbestaendeChargen WHERE Mandant = @Mandant AND BestandsID = @BestandsID ORDER BY Charge");
                c.AppendInParameter("Mandant", typeof(short), item.Mandant);
                c.AppendInParameter("BestandsID", typeof(int), item.BestandsID);
                using (var r = c.ExecuteReader())
                    while (r.Read()) item.RelatedLagerplatzbestaendeChargen.Add(new LagerplatzbestaendeChargenItem { BestandsID = item.BestandsID, Charge = r.GetString("Charge"), Menge = r.GetDecimal("Menge") });
                var s = conn.CreateSqlStringCommand("SELECT Seriennummer FROM ELBELORLagerplatzbestaendeSerienNr WHERE Mandant = @Mandant AND BestandsID = @BestandsID ORDER BY Seriennummer");
                s.AppendInParameter("Mandant", typeof(short), item.Mandant);
                s.AppendInParameter("BestandsID", typeof(int), item.BestandsID);
                using (var r = s.ExecuteReader())
                    while (r.Read()) item.RelatedLagerplatzbestaendeSerienNr.Add(new LagerplatzbestaendeSerienNrItem { BestandsID = item.BestandsID, Seriennummer = r.GetString("Seriennummer") });
            }
            return set;
        }
    }
}
