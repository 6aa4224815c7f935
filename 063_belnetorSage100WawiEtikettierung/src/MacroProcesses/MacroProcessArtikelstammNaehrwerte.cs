/*
 * Macro process that handles _Methode ArtikelstammNaehrwertGetDruckKennzeichen. It looks up a
 * Nährwert by its _ID for the current client through NaehrwertData.GetNaehrwertItem and writes the
 * item's bold, italic and print flags back into the parameters as TRUE or FALSE strings. A zero
 * id, or an id with no stored item, cancels with a message instead. Other method names do nothing,
 * and any exception ends as a cancel carrying its message.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;
using dp = belnetor.Sage100.Integration.Data.GenericDeviceDapper;
using me = belnetor.Sage100.Integration.Data.GenericDeviceDapper;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
  public class MacroProcessArtikelstammNaehrwerte : MacroProcessBase
  {
    protected override string Name => "MacroProcessArtikelstammNaehrwerte";

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        string methodName = ConversionHelper.ToString(parameters.TryGetItem("_Methode").Value);
        TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammNaehrwerte Execute::" + methodName);
        switch (methodName)
        {
          case "ArtikelstammNaehrwertGetDruckKennzeichen":
            ArtikelstammNaehrwertGetDruckKennzeichen(parameters, ref cancel, ref cancelMessage);
            break;

          default:
            break;
        }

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

    /// <summary>
    /// Zur ID des Nährwertes müssen die Kennzeichen an das Kontrakt-Objekt zurückgegeben werden.
    /// </summary>
    /// <param name="parameters"></param>
    private void ArtikelstammNaehrwertGetDruckKennzeichen(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammNaehrwerte ArtikelstammNaehrwertGetDruckKennzeichen BEGIN");
      try
      {
        // The three flags are read from the parameters but are overwritten from the stored item
        // before being written back, so their incoming values never affect the result.
        int naehrwertId = ConversionHelper.ToInt32(parameters.TryGetItem("_ID").Value);
        bool istFett = ConversionHelper.ToBoolean(parameters.TryGetItem("_IstFettSchrift").Value);
        bool istKursiv = ConversionHelper.ToBoolean(parameters.TryGetItem("_IstKursivSchrift").Value);
        bool istDruck = ConversionHelper.ToBoolean(parameters.TryGetItem("_IstDruck").Value);

        // Id 0 is rejected before any database access, with the same message that an unknown id
        // gets.
        if (naehrwertId == 0)
        {
          cancel = true;
          cancelMessage = String.Format("Angegeben Nährwert-ID {0} existiert nicht!", naehrwertId);
          return;
        }

        // Passes the connection and transaction obtained from the main device through
        // RealConnection and RealTransaction, together with the client id.
        NaehrwertItem naehrwertItem = NaehrwertData.
          GetNaehrwertItem(me.RealConnection(this.Mandant.MainDevice),
           me.RealTransaction(this.Mandant.MainDevice), this.Mandant.Id, naehrwertId);
        if (naehrwertItem == null)
        {
          cancel = true;
          cancelMessage = String.Format("Angegeben Nährwert-ID {0} existiert nicht!", naehrwertId);
          return;
        }
        istFett = naehrwertItem.IstFettSchrift;
        istKursiv = naehrwertItem.IstKursivSchrift;
        istDruck = naehrwertItem.IstDruck;

        // Flags are written as the literal strings TRUE and FALSE, e.g. an item with bold set and
        // italic and print unset yields TRUE, FALSE, FALSE.
        parameters.TryGetItem("_IstFettSchrift").Value = istFett ? "TRUE" : "FALSE";
        parameters.TryGetItem("_IstKursivSchrift").Value = istKursiv ? "TRUE" : "FALSE";
        parameters.TryGetItem("_IstDruck").Value = istDruck ? "TRUE" : "FALSE";
      }
      catch (Exception e)
      {
        belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
        // Rethrown after logging so that Execute turns it into a cancel with the exception
        // message.
        throw e;
      }
      finally
      {
        TraceLog.LogVerbose("BEGIN MacroProcessArtikelstammNaehrwerte ArtikelstammNaehrwertGetDruckKennzeichen END");
      }
    }
  }
}
