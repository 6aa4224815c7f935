// Stand-in for the Renlarex host: bin proposals for a quantity of an article (Renlarex.OfficeLine.Wawi.LagerEngine.Lagerzuordnung).
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class Lagerzuordnung
    {
        private readonly Mandant _mandant;

        public Lagerzuordnung(Mandant mandant, DateTime datum)
        {
            _mandant = mandant;
            Datum = datum;
        }

        public DateTime Datum { get; }

        /// <summary>A withdrawal takes the bins holding the article, largest stock first, until the quantity is
        /// covered; a receipt goes to the article's bin (ELBELORArtikel.PlatzID).</summary>
        public PlaetzeEintragCollection ErstellePlatzvorschlaege(string artikelnummer, int auspraegungsHandle, decimal menge, Lagerwirkung wirkung)
        {
            var result = new PlaetzeEintragCollection();
            var artikel = SqlStrings.ToSqlString(artikelnummer);
            if (wirkung == Lagerwirkung.Zugang)
            {
                var platz = _mandant.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORArtikel", "Mandant = " + _mandant.Id + " AND Artikelnummer = " + artikel, 0);
                if (platz != 0) result.Add(new PlaetzeEintrag { PlatzHandle = platz, MengeLager = menge });
                return result;
            }
            var rest = menge;
            using (var r = _mandant.MainDevice.GenericConnection.ExecuteReader("SELECT PlatzID, SUM(Bestand) AS Bestand FROM ELBELORLagerplatzbestaende WHERE Mandant = " + _mandant.Id
                                                                                + " AND Artikelnummer = " + artikel + " AND AuspraegungID = " + auspraegungsHandle
                                                                                + " GROUP BY PlatzID HAVING SUM(Bestand) > 0 ORDER BY SUM(Bestand) DESC, PlatzID"))
                while (rest > 0 && r.Read())
                {
                    var take = Math.Min(rest, r.GetDecimal("Bestand"));
                    result.Add(new PlaetzeEintrag { PlatzHandle = r.GetInt32("PlatzID"), MengeLager = take });
                    rest -= take;
                }
            return result;
        }
    }
}
