// Stand-in for the Renlarex host: the company's accounting periods from ELBELORMandantenPerioden
// (Renlarex.OfficeLine.Engine.PeriodenManager; Perioden is its period list).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class PeriodenManager
    {
        public PeriodenManager(Mandant mandant) { Perioden = new Perioden(mandant); }

        public Perioden Perioden { get; }
    }

    public class Perioden
    {
        private readonly Mandant _mandant;
        internal Perioden(Mandant mandant) { _mandant = mandant; }

        /// <summary>The overall period number (PeriodeGesamt) whose range holds the date; Nothing when none does.</summary>
        public int? Date2Periode(DateTime datum)
        {
            var cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(
                "SELECT TOP 1 PeriodeGesamt FROM ELBELORMandantenPerioden WHERE Mandant = @man AND Beginn <= @d AND Ende >= @d ORDER BY PeriodeGesamt");
            cmd.AppendInParameter("man", typeof(short), _mandant.Id);
            cmd.AppendInParameter("d", typeof(DateTime), datum.Date);
            var v = cmd.ExecuteScalar();
            return v == null || v is DBNull ? (int?)null : Convert.ToInt32(v);
        }
    }
}
