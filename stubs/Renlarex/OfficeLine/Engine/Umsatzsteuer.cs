// Stand-in for the Renlarex host: one VAT code (Renlarex.OfficeLine.Engine.Umsatzsteuer); the rate is read from the
// company's tax table ELBELORSteuertabelle (Land '*' or the code's only row), 0 when the code has none.
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class Umsatzsteuer
    {
        private readonly Mandant _man;
        public Umsatzsteuer(Mandant man, short steuercode, string wkz) { _man = man; Steuercode = steuercode; Wkz = wkz; }

        public short Steuercode { get; }
        public string Wkz { get; }

        public decimal GetSteuersatz(int periode)
        {
            using (var cmd = _man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.CommandText = "SELECT Steuersatz FROM ELBELORSteuertabelle WHERE Mandant = @m AND Steuercode = @code ORDER BY CASE WHEN Land = '*' THEN 0 ELSE 1 END";
                var p = cmd.CreateParameter(); p.ParameterName = "@code"; p.Value = Steuercode; cmd.Parameters.Add(p);
                var m = cmd.CreateParameter(); m.ParameterName = "@m"; m.Value = _man.Id; cmd.Parameters.Add(m);
                var v = cmd.ExecuteScalar();
                return v == null || v is DBNull ? 0m : Convert.ToDecimal(v);
            }
        }

        /// <summary>The tax contained in a gross amount.</summary>
        public decimal GetSteuerBrutto(decimal brutto, int periode)
        {
            var satz = GetSteuersatz(periode);
            return Math.Round(brutto * satz / (100m + satz), 2, MidpointRounding.AwayFromZero);
        }

        public decimal GetSteuerNetto(decimal netto, int periode) => Math.Round(netto * GetSteuersatz(periode) / 100m, 2, MidpointRounding.AwayFromZero);
    }
}
