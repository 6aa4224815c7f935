/*
 * Macro process that prints labels for a range of Anlagen and groups. It reads the range bounds,
 * count, report, printer and preview flag from the incoming parameters, and turns the count and
 * every non-empty bound into report parameters with an rp prefix. It then passes these with a
 * print configuration to PrintEngine.PrintReport for the current Mandant. Any exception during
 * reading or printing becomes a cancel carrying the exception message instead of being thrown. The
 * incoming parameters object is returned in both cases.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
  internal class EtikettenDruckAnlagen : MacroProcessBase 
  {
    /// <summary>Liefert den Namen des MacroProcess</summary>
    protected override string Name
    {
      get { return "EtikettenDruckAnlagen"; }
    }

    #region Public Methods

    /// <summary>
    /// The result is reported only through cancel and cancelMessage; printing happens as a side
    /// effect and the returned object is the one passed in.
    /// </summary>
    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      try
      {
        string anlageVon;
        string anlageBis;
        string gruppeVon;
        string gruppeBis;
        int anzahl;
        string bericht;
        string drucker;
        bool vorschau;

        // All eight values are converted through ConversionHelper inside the try, so a failure
        // while reading any of them ends in the catch below as a cancel.
        anlageVon = ConversionHelper.ToString(parameters.TryGetItem("AnlageVon").Value);
        anlageBis = ConversionHelper.ToString(parameters.TryGetItem("AnlageBis").Value);
        gruppeVon = ConversionHelper.ToString(parameters.TryGetItem("GruppeVon").Value);
        gruppeBis = ConversionHelper.ToString(parameters.TryGetItem("GruppeBis").Value);
        anzahl = ConversionHelper.ToInt32(parameters.TryGetItem("Anzahl").Value);
        bericht = ConversionHelper.ToString(parameters.TryGetItem("Bericht").Value);
        drucker = ConversionHelper.ToString(parameters.TryGetItem("Drucker").Value);
        vorschau = ConversionHelper.ToBoolean(parameters.TryGetItem("Vorschau").Value);

        // rpAnzahl is added in every case, even when Anzahl is 0, while each range bound is added
        // only when given, so a missing bound is simply not passed to the report.
        NamedParameters namedParameters = new NamedParameters()
        {
          new NamedParameter(){ Name = "rpAnzahl", DataType = DataTypeSimple.Number, Value = anzahl.ToString() }
        };

        // Anlage bounds go to the report as Number and are skipped only when exactly empty, while
        // group bounds go as Text and are also skipped when they are whitespace only.
        if (anlageVon != string.Empty)
          namedParameters.Add(new NamedParameter() { Name = "rpAnlageVon", DataType = DataTypeSimple.Number, Value = anlageVon.ToString() });
        if (anlageBis != string.Empty)
          namedParameters.Add(new NamedParameter() { Name = "rpAnlageBis", DataType = DataTypeSimple.Number, Value = anlageBis.ToString() });
        if (!string.IsNullOrWhiteSpace(gruppeVon))
          namedParameters.Add(new NamedParameter() { Name = "rpGruppeVon", DataType = DataTypeSimple.Text, Value = gruppeVon.ToString() });
        if (!string.IsNullOrWhiteSpace(gruppeBis))
          namedParameters.Add(new NamedParameter() { Name = "rpGruppeBis", DataType = DataTypeSimple.Text, Value = gruppeBis.ToString() });

        // Anzahl is narrowed to short for Quantity; in an unchecked context a count above 32767
        // wraps, e.g. 40000 becomes -25536.
        DruckConfig druckConfiguration = new DruckConfig()
        {
          Quantity = (short)anzahl,
          Printer = drucker,
          Preview = vorschau,
          Report = bericht,
          PrintAsynch = false,
        };

        belnetor.Sage100.Integration.Print.PrintEngine printEngine = new belnetor.Sage100.Integration.Print.PrintEngine();
        // Runs for the process's Mandant with the configuration and the collected report
        // parameters, with "Abf" passed on as given.
        printEngine.PrintReport(this.Mandant, druckConfiguration, namedParameters, "Abf");

        cancel = false;
        cancelMessage = string.Empty;
        return parameters;
      }
      catch (Exception ex)
      {
        // Reached by any exception from conversion or printing: the message becomes the cancel
        // message and the parameters are still returned.
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    #endregion Public Methods

    protected override void Prepare()
    {
    }
  }
}
