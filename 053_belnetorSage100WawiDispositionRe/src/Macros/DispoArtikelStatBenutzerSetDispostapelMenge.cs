/*
 * Takes a semicolon-separated list of production order ids and applies it to one user's statistic
 * rows within the Mandant's current transaction. It first sets the stack quantities from those ids
 * and then runs the disposition call for the same user. Errors are reported through the cancel
 * flag and message, not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.Logging;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.Services;

using belnetor.Disposition;

using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Framework.Data;
using Renlarex.OfficeLine.Engine;
using System.Xml.Serialization;
using System.Data.SqlClient;
using System.ComponentModel.Design.Serialization;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
  public class DispoArtikelStatBenutzerSetDispostapelMenge : MacroProcessBase
  {
    protected override string Name { get { return "DispoArtikelStatBenutzerSetDispostapelMenge"; } }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        string method = "";
        string benutzer = "";
        string dispostapel = "";
        if (parameters.Any(p => p.Name == "_Method")) method = ConversionHelper.ToString(parameters.TryGetItem("_Method")?.Value);
        if (parameters.Any(p => p.Name == "_Benutzer")) benutzer = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer")?.Value);
        if (parameters.Any(p => p.Name == "_Dispostapel")) dispostapel = ConversionHelper.ToString(parameters.TryGetItem("_Dispostapel")?.Value);

        // An empty or blank list returns early without touching the data or the cancel fields.
        if (string.IsNullOrWhiteSpace(dispostapel))
          return parameters;

        // Quotes are stripped, but entries are neither trimmed nor filtered. So "\"12\";\"15\""
        // yields the ids 12 and 15, while a trailing semicolon adds an empty entry to the list.
        dispostapel = dispostapel.Replace("\"", "");
        List<string> fertigungsauftragIDs = dispostapel.Split(';').ToList();
        DisArtikelStatistikBenutzerData.SetDispostapelMenge(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, Mandant.Id, benutzer, fertigungsauftragIDs);
        // This call must follow the quantity update and uses the same connection and transaction
        // as that update.
        DisArtikelStatistikBenutzerData.SetDispostapelMengeDisponieren(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, Mandant.Id, benutzer);
        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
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
