/*
 * Dispatches on the _Method parameter to prepare, run or delete the per-Mandant priority
 * calculation. The initialize step only computes a twelve-period window and writes it back into
 * the parameters. The set step reads that window and passes it to a stored procedure, and the
 * delete step runs a second procedure keyed by the Mandant alone. Failures set the cancel fields
 * and are then rethrown.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.Services;

using Dapper;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;

using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
  public class DispoArtikelStatBenutzerPriorität : MacroProcessBase
  {
    protected override string Name { get { return "DispoArtikelStatBenutzerPriorität"; } }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        if (!parameters.Any(p => p.Name == "_Method")) throw new ArgumentNullException("Method");
        string spName = parameters.TryGetItem("_Method").Value;
        int periodeVon = 0;
        int periodeBis = 0;
        // A _Method value that matches no case does nothing, and the parameters come back
        // unchanged.
        switch (spName)
        {
          case "DispoArtikelStatBenutzerPrioritätInitializePerioden":
            if (!parameters.Any(p => p.Name == "_PeriodeVon")) throw new ArgumentNullException("PeriodeVon");
            if (!parameters.Any(p => p.Name == "_PeriodeBis")) throw new ArgumentNullException("PeriodeBis");

            DateTime vormonat = DateTime.Now.AddMonths(-1);
            // Periods are encoded as Year * 1000 + Month. If the previous month is March 2024,
            // this gives 2024003, and the start becomes 2024003 - 1000 + 1 = 2023004. The window
            // is then April 2023 through March 2024.
            periodeBis = vormonat.Year * 1000 + vormonat.Month;
            // When the end is December, the start is January of the same year; in January the end
            // is December of the prior year.
            periodeVon = vormonat.Month == 12 ? (periodeBis - 11) : (periodeBis - 1000 + 1);
            // Both keys were checked above because their existing entries are overwritten in
            // place. The caller reads the computed window from the returned parameters.
            parameters.TryGetItem("_PeriodeVon").Value = periodeVon.ToString();
            parameters.TryGetItem("_PeriodeBis").Value = periodeBis.ToString();

            break;
          case "DispoArtikelStatBenutzerPrioritätSetzen":
            if (!parameters.Any(p => p.Name == "_PeriodeVon")) throw new ArgumentNullException("PeriodeVon");
            if (!parameters.Any(p => p.Name == "_PeriodeBis")) throw new ArgumentNullException("PeriodeBis");
            // Here the window comes from the caller, for example the values written by the
            // initialize method. Both values are parsed as integers in the same Year * 1000 +
            // Month encoding.
            periodeVon = ConversionHelper.ToInt32(parameters.TryGetItem("_PeriodeVon").Value);
            periodeBis = ConversionHelper.ToInt32(parameters.TryGetItem("_PeriodeBis").Value);

            Mandant.MainDevice.Execute("abaProcDisArtikelStatistikPrioritaet", new { Mandant_ID = Mandant.Id, Periode_Von = periodeVon, Periode_Bis = periodeBis }, null, null, CommandType.StoredProcedure);
            break;
          // Deletion needs no period parameters, only the Mandant id.
          case "DispoArtikelStatBenutzerPrioritätLoeschen":
            Mandant.MainDevice.Execute("abaProcDisArtikelStatistikPrioritaetLoeschen", new { Mandant_ID = Mandant.Id }, null, null, CommandType.StoredProcedure);
            break;
        }

        return parameters;
      }
      catch (Exception ex)
      {
        // The cancel fields are set before the rethrow, so the caller sees both the flags and the
        // exception.
        cancel = true;
        cancelMessage = ex.Message;
        throw ex;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
