// Stand-in for the Renlarex host: the company's accounting periods, rows of ELBELORMandantenPerioden (Renlarex.OfficeLine.Engine.Perioden).
using System;
using System.Globalization;

namespace Renlarex.OfficeLine.Engine
{
    public class Perioden
    {
        private readonly Mandant _man;

        public Perioden(Mandant man) { _man = man; }

        /// <summary>The period (PeriodeGesamt, year * 1000 + period) containing the date; without a period row year * 1000 + month.
        /// Nullable as in the host (callers read .Value or cast).</summary>
        public int? Date2Periode(DateTime date)
        {
            using (var cmd = _man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = _man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT PeriodeGesamt FROM ELBELORMandantenPerioden WHERE Mandant = @m AND Beginn <= @d AND Ende >= @d";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", _man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "d", date.Date);
                var v = cmd.ExecuteScalar();
                return v == null || v is DBNull ? date.Year * 1000 + date.Month : Convert.ToInt32(v, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>True when the period (PeriodeGesamt) is locked (ELBELORMandantenPerioden.Gesperrt).</summary>
        public bool IsPeriodeLocked(int periode) =>
            _man.MainDevice.Lookup.GetInt32("Gesperrt", "ELBELORMandantenPerioden", "Mandant = " + _man.Id + " AND PeriodeGesamt = " + periode) != 0;
    }
}
