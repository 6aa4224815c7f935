// Stand-in for the Renlarex host: the moving average purchase price of an article variant
// (ELBELORArtikelVarianten.MittlererEK) (Renlarex.OfficeLine.Wawi.Basic.MittlererEKBerechnung).
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.Basic
{
    public static class MittlererEKBerechnung
    {
        /// <summary>Mixes a receipt of <paramref name="menge"/> worth <paramref name="gesamtpreis"/> into the average:
        /// the stock before it (bins now minus the receipt) at the old average plus the receipt, divided by the sum.</summary>
        public static void Calculate(Mandant mandant, string artikelnummer, int auspraegungsHandle, DateTime datum, decimal menge, decimal gesamtpreis, bool a, bool b)
        {
            var where = "Mandant = " + mandant.Id + " AND Artikelnummer = " + SqlStrings.ToSqlString(artikelnummer) + " AND AuspraegungID = " + auspraegungsHandle;
            var bestand = mandant.MainDevice.Lookup.Sum("Bestand", "ELBELORLagerplatzbestaende", where) - menge;
            var alt = mandant.MainDevice.Lookup.GetDecimal("MittlererEK", "ELBELORArtikelVarianten", where, 0m);
            if (bestand < 0) bestand = 0;
            var nenner = bestand + menge;
            if (nenner == 0) return;
            var neu = Mathematic.Round((bestand * alt + gesamtpreis) / nenner, 4);
            var cmd = mandant.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORArtikelVarianten SET MittlererEK = @ek WHERE " + where);
            cmd.AppendInParameter("ek", typeof(decimal), neu);
            cmd.ExecuteNonQuery();
        }
    }
}
