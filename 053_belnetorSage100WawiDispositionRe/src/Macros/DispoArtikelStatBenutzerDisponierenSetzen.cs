/*
 * Marks statistic rows for disposition inside the Mandant's current connection and transaction. It
 * either marks a single row chosen by record id or the rows of one user. Any failure is reported
 * through the cancel flag and message instead of an exception.
 */
using System;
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

using belnetor.Disposition;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
  public class DispoArtikelStatBenutzerDisponierenSetzen : MacroProcessBase
  {
    protected override string Name { get { return "DispoArtikelStatBenutzerDisponierenSetzen"; } }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        int recordId = 0;
        string benutzer = "";
        bool reset = false;
        if (parameters.Any(p => p.Name == "_RecordId")) recordId = ConversionHelper.ToInt32(parameters.TryGetItem("_RecordId")?.Value);
        if (parameters.Any(p => p.Name == "_Benutzer")) benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
        if (parameters.Any(p => p.Name == "_Reset")) reset = ConversionHelper.ToBoolean(parameters.TryGetItem("_Reset")?.Value);
        // A positive _RecordId takes precedence, and _Benutzer and _Reset are then ignored. With
        // no record id, or a zero one, the user-wide overload runs instead, receiving Mandant.Id
        // twice plus the user and reset flag.
        if (recordId > 0)
          DisArtikelStatistikBenutzerData.SetDisponieren(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), recordId);
        else
          DisArtikelStatistikBenutzerData.SetDisponieren(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, Mandant.Id, benutzer, reset);

        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
        // Exceptions are not rethrown: the caller gets cancel set to true, the exception text as
        // the message, and its own parameters back.
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
    }
  }
}
