// Stand-in for the Renlarex host: common tools, rounding of stock quantities (Renlarex.OfficeLine.Wawi.Utilities.CommonTools;
// Rundungsmodus is its rounding mode).
using System;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Wawi.Utilities
{
    public static class CommonTools
    {
        public enum Rundungsmodus : short
        {
            Kaufmaennisch = 0,
            Aufrunden = 1,
            Abrunden = 2
        }

        public static decimal RoundLagerbestand(decimal menge, short nachkommastellen, Rundungsmodus modus)
            => Mathematic.Round(menge, nachkommastellen, (short)modus);

        public static decimal RoundLagerbestand(decimal menge, short nachkommastellen) => RoundLagerbestand(menge, nachkommastellen, Rundungsmodus.Kaufmaennisch);

        /// <summary>True while the account keeps within its credit limit (ELBELORKontokorrent.Kreditlimit, 0: none). The stand-in keeps
        /// no open items: the credit used is the outstanding amount <paramref name="ausstehend"/> (015).</summary>
        public static bool CheckKreditlimit(Renlarex.OfficeLine.Engine.Mandant man, string konto, string ktoArt, int? periode, decimal ausstehend, string wkz,
                                            ref decimal kreditLimit, ref decimal kreditVerbrauch, ref string errMsg)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT Kreditlimit FROM ELBELORKontokorrent WHERE Mandant = @man AND Kto = @kto AND KtoArt = @art");
            cmd.AppendInParameter("man", typeof(short), man.Id);
            cmd.AppendInParameter("kto", typeof(string), konto);
            cmd.AppendInParameter("art", typeof(string), ktoArt);
            var v = cmd.ExecuteScalar();
            kreditLimit = v == null || v is DBNull ? 0m : Convert.ToDecimal(v);
            kreditVerbrauch = ausstehend;
            if (kreditLimit == 0m || kreditVerbrauch <= kreditLimit) return true;
            errMsg = "Das Kreditlimit von " + konto + " (" + kreditLimit.ToString("N2") + " " + wkz + ") ist überschritten.";
            return false;
        }
    }
}
