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

        /// <summary>The period row <paramref name="wert"/> (PeriodeGesamt); a period without a row is open and spans its month.</summary>
        public Periode this[PeriodenWert wert]
        {
            get
            {
                var p = new Periode { PeriodenWert = wert };
                using (var cmd = _man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
                {
                    cmd.Transaction = _man.MainDevice.ConnectionAdoNet.RealTransaction;
                    cmd.CommandText = "SELECT Beginn, Ende, Gesperrt FROM ELBELORMandantenPerioden WHERE Mandant = @m AND PeriodeGesamt = @p";
                    Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", _man.Id);
                    Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "p", wert.Value);
                    using (var r = cmd.ExecuteReader())
                    {
                        if (r.Read())
                        {
                            p.Beginn = r.IsDBNull(0) ? default(DateTime) : Convert.ToDateTime(r.GetValue(0), CultureInfo.InvariantCulture);
                            p.Ende = r.IsDBNull(1) ? default(DateTime) : Convert.ToDateTime(r.GetValue(1), CultureInfo.InvariantCulture);
                            p.IsGesperrt = !r.IsDBNull(2) && Convert.ToInt32(r.GetValue(2), CultureInfo.InvariantCulture) != 0;
                        }
                        else if (wert.Value % 1000 >= 1 && wert.Value % 1000 <= 12)
                        {
                            p.Beginn = new DateTime(wert.Value / 1000, wert.Value % 1000, 1);
                            p.Ende = p.Beginn.AddMonths(1).AddDays(-1);
                        }
                    }
                }
                return p;
            }
        }

        /// <summary>The first day of period <paramref name="periode"/> (PeriodeGesamt); DateTime.MinValue when there is none.</summary>
        public DateTime Periode2Date(int periode) { var b = this[new PeriodenWert(periode)].Beginn; return b == default(DateTime) ? DateTime.MinValue : b; }

        /// <summary>The last period the company has (highest PeriodeGesamt).</summary>
        public Periode LastValidPeriod =>
            this[new PeriodenWert(_man.MainDevice.Lookup.GetInt32("MAX(PeriodeGesamt)", "ELBELORMandantenPerioden", "Mandant = " + _man.Id))];

        /// <summary>True when the period (PeriodeGesamt) is locked (ELBELORMandantenPerioden.Gesperrt).</summary>
        public bool IsPeriodeLocked(int periode) =>
            _man.MainDevice.Lookup.GetInt32("Gesperrt", "ELBELORMandantenPerioden", "Mandant = " + _man.Id + " AND PeriodeGesamt = " + periode) != 0;
    }
}
