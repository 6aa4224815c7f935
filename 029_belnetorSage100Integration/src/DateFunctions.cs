/*
 * Reads and writes per-user settings for the application date and the current mandant year, and
 * maps a date to a period number through the ELBELORMandantenPerioden table. SetManJahr builds on
 * Date2Periode and stores a year derived from the period number. AppDate can return a date stored
 * earlier by SetCurrentDate.
 */
using System;
using System.Data;

using belnetor.Sage100.Integration.Properties;

using Dapper;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices;
using Renlarex.Settings.OfficeLine.ConfigurationService;

namespace belnetor.Sage100.Integration;

public static class DateFunctions
{
    /// <summary>
    /// Converts the stored ELBELORManJahr setting to a short; the current calendar year is passed
    /// to QueryValue along with the key.
    /// </summary>
    public static short ManJahr =>
      ConversionHelper.ToInt16(ConfigurationAccess.CurrentUserConfig.QueryValue(string.Empty, "ELBELORManJahr", (object)System.DateTime.Now.Year,
          "Abf"));

    public static System.DateTime AppDate
    {
        get
        {
            bool b = ConversionHelper.ToBoolean(ConfigurationAccess.CurrentUserConfig.QueryValue("Abf", "ELBELORDateAuto", "-1"));
            // When the ELBELORDateAuto flag is on, any stored date is ignored and today is
            // returned.
            if (b)
                return System.DateTime.Today.Date;
            string e = ConversionHelper.ToString(ConfigurationAccess.CurrentUserConfig.QueryValue("Abf", "ELBELORDate", string.Empty));
            // An empty or unparsable stored value falls back to today rather than failing.
            // SetCurrentDate writes with ToShortDateString and TryParse reads under the same
            // current culture.
            return System.DateTime.TryParse(e, out System.DateTime f) ? f : System.DateTime.Today.Date;
        }
    }

    /// <summary>
    /// Dapper's ExecuteScalar&lt;int&gt; yields 0 when no period row covers the date, and
    /// SetManJahr treats 0 as "no period". The readuncommitted hint reads the table without waiting
    /// on other transactions' locks.
    /// </summary>
    public static int Date2Periode(IDbConnection conn, IDbTransaction transaction, short manId, System.DateTime datum) =>
        conn.ExecuteScalar<int>(
             "select top 1 PeriodeGesamt from ELBELORMandantenPerioden with (readuncommitted) where Mandant = @Mandant and Beginn <= @Datum and Ende >= @Datum",
             new { Mandant = manId, Datum = datum }, transaction);

    public static void SetCurrentDate() => ConfigurationAccess.CurrentUserConfig.SetValue("Abf", "ELBELORDate",
            System.DateTime.Now.ToShortDateString());

    public static void SetManJahr(IDbConnection conn, IDbTransaction transaction, short manId, System.DateTime datum)
    {
        int periode = Date2Periode(conn, transaction, manId, datum);
        if (periode == 0)
            throw new System.InvalidOperationException(string.Format(Resources.ErrorNoPeriodeForDateDefined,
                datum.ToShortDateString()));
        // Integer division drops the last three digits, so a period number of 2024005 stores 2024.
        int val = periode / 1000;
        ConfigurationAccess.CurrentUserConfig.SetValue(string.Empty, "ELBELORManJahr", val);
    }
}
