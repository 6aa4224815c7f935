/*
 * Masks or unmasks a text for macro callers. It reads _Input and the _Demaskieren flag, passes
 * both to ErfassungsHelper.MaskiereText and returns the result as _Output. Exceptions are logged
 * and turned into a cancel with the exception message, and the input parameters are returned.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Shared;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Macros
{
  public class MacroMaskiereString : MacroProcessBase
  {
    protected override string Name
    {
      get
      {
        return "MacroMaskiereString";
      }
    }

    protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
    {
      TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "'");
      try
      {
        var paramInput = parameters.TryGetItem("_Input");
        // A missing flag defaults to false, which selects masking rather than unmasking.
        var demaskieren = parameters.TryGetItem("_Demaskieren")?.Value.ToBoolean() ?? false;

        // The input stays null when the parameter or its value is absent, and null is then passed
        // on to MaskiereText as it is.
        string input = null;
        if (paramInput != null && paramInput.Value != null)
        {
          input = paramInput.Value;
        }

        NamedParameters returnParameters = new NamedParameters();

        var output = ErfassungsHelper.MaskiereText(input, demaskieren);
        returnParameters.Add(new NamedParameter("_Output", output, DataTypeSimple.String));

        return returnParameters;
      }
      catch (Exception ex)
      {
        TraceLog.LogException(ex);
        cancel = true;
        cancelMessage = ex.Message;
        return parameters;
      }
    }

    protected override void Prepare()
    {
      // Prepare only writes a verbose trace entry.
      TraceLog.LogVerbose("MacroProcess.Prepare '" + Name + "'");
    }

  }
}
