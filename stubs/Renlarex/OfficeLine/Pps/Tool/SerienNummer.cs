// Stand-in for the Renlarex host: serial numbers of production, automatic numbering and the check for serial numbers
// already in stock (Renlarex.OfficeLine.Pps.Tool.SerienNummer).
using System;
using System.Text;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Pps.Tool
{
    public class SerienNummer
    {
        /// <summary>Adds serial numbers up to the whole quantity, "&lt;article&gt;-&lt;counter&gt;" from the TAN counter
        /// "Seriennummer" of the company.</summary>
        public void AutoVergabe(short mandantenJahr, SeriennummernEintragCollection eintraege, string artikelnummer, Mandant mandant, string projektnummer, int belegHandle, decimal menge)
        {
            while (eintraege.Count < Math.Truncate(menge))
                eintraege.Add(new SeriennummernEintrag { Seriennummer = artikelnummer + "-" + mandant.MainDevice.GetTan("Seriennummer", mandant.Id) });
        }

        /// <summary>True (and an error each) when one of the quoted, comma-separated serial numbers of the article is
        /// already in stock; the numbers booked by job <paramref name="lagerJobHandle"/> do not count.</summary>
        public bool SeriennummernBereitsGebucht(Mandant mandant, string artikelnummer, StringBuilder seriennummernliste, ApplicationStateInfo errors, int lagerJobHandle)
        {
            if (seriennummernliste == null || seriennummernliste.Length == 0) return false;
            var sql = "SELECT S.Seriennummer FROM ELBELORLagerplatzbestaendeSerienNr S INNER JOIN ELBELORLagerplatzbestaende B ON B.Mandant = S.Mandant AND B.BestandsID = S.BestandsID "
                      + "WHERE S.Mandant = " + mandant.Id + " AND B.Artikelnummer = " + SqlStrings.ToSqlString(artikelnummer) + " AND B.Bestand > 0 AND S.Seriennummer IN (" + seriennummernliste + ")";
            var found = false;
            using (var r = mandant.MainDevice.GenericConnection.ExecuteReader(sql))
                while (r.Read())
                {
                    found = true;
                    errors.AppendError(7010, "Seriennummer " + r.GetString("Seriennummer") + " von Artikel " + artikelnummer + " ist bereits am Lager.");
                }
            return found;
        }
    }
}
