/*
 * This macro reads recalculation settings from named parameters into one RecalcOptions object. It
 * then runs up to two separate recalculations: purchase-document batch costs through
 * BelegKostenManager, then production (PPS) batch costs through
 * ChargenKostenManager.RecalcKostenPps. Each runs only when its own flag is set, so both, one or
 * neither may run. On success cancel is cleared. Any exception is logged and turned into cancel =
 * true with the exception message. The same parameters object is returned in every case.
 */
namespace belnetor.Sage100.Wawi.Chargenkosten.RealTimeData.Macros
{
    using Renlarex.Core.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;

    using System;

    using Renlarex.OfficeLine.Engine;

using Renlarex.Shared.RealTimeData;
using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
    using belnetor.Sage100.Wawi.Chargenkosten.Logic;
    using belnetor.Sage100.Wawi.Chargenkosten.Helper;

    public class CalculateChargenkosten : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "FibuUebergabe";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
           
	             // Each value goes through ConversionHelper after TryGetItem(...)?.Value, so a
	             // missing item reaches the converter as null instead of throwing here.
	             RecalcOptions recalcOptions = new RecalcOptions
                    {
                        NurChargenMitBestand = ConversionHelper.ToBoolean(parameters.TryGetItem("KalkulationChargenNurBestand")?.Value),
                        RecalcChargenkostenEinkauf = ConversionHelper.ToBoolean(parameters.TryGetItem("EinkaufKalkulation")?.Value),
                        BelegartKennzeichen = ConversionHelper.ToString(parameters.TryGetItem("EinkaufBelegart")?.Value),
                        BelegjahrVon = ConversionHelper.ToInt16(parameters.TryGetItem("EinkaufBelegjahrVon")?.Value),
                        BelegjahrBis = ConversionHelper.ToInt16(parameters.TryGetItem("EinkaufBelegjahrBis")?.Value),
                        BelegdatumVon = ConversionHelper.ToDateTime(parameters.TryGetItem("EinkaufBelegdatumVon")?.Value),
                        BelegdatumBis = ConversionHelper.ToDateTime(parameters.TryGetItem("EinkaufBelegdatumBis")?.Value),
                        RecalcChargenkostenPps = ConversionHelper.ToBoolean(parameters.TryGetItem("ProduktionKalkulation")?.Value),
                        NichtBeendeteFertigungsauftraege = ConversionHelper.ToBoolean(parameters.TryGetItem("ProduktionKalkulationFaNichtBeendet")?.Value),
                        FertigungsauftragVon = ConversionHelper.ToInt32(parameters.TryGetItem("ProduktionBelID")?.Value),
                        FertigungsauftragBis = ConversionHelper.ToInt32(parameters.TryGetItem("ProduktionBelID")?.Value),
                        BeendetDatumVon = ConversionHelper.ToDateTime(parameters.TryGetItem("ProduktionIstendterminVon")?.Value),
                        BeendetDatumBis = ConversionHelper.ToDateTime(parameters.TryGetItem("ProduktionIstendterminBis")?.Value)
                    };

                // The purchase recalculation runs before the PPS one. If it throws, the PPS step
                // is skipped and the whole macro is cancelled.
                if (recalcOptions.RecalcChargenkostenEinkauf)
                {
                    // A new KostenConfig is built from the Mandant on every run.
                    // CalcChargenMitBestandOnly takes the same flag that is also stored in
                    // recalcOptions.NurChargenMitBestand.
                    var belegManager = new BelegKostenManager(Mandant, new KostenConfig(Mandant))
                    {
                        CalcChargenMitBestandOnly = recalcOptions.NurChargenMitBestand
                    };
                    belegManager.RecalculateChargenpreisEinkauf(recalcOptions);

                }

                // The PPS recalculation does not depend on the purchase flag. With both flags set,
                // it runs second, after the purchase recalculation has finished.
                if (recalcOptions.RecalcChargenkostenPps)
                    ChargenKostenManager.RecalcKostenPps(Mandant, recalcOptions, true);

                // cancel and cancelMessage are ref parameters, so both are set explicitly on
                // success and are not left with the caller's values.
                cancel = false;
                cancelMessage = string.Empty;

                return parameters;



            } catch (Exception e)
            {
                // The exception is logged here and not rethrown. The caller learns of the failure
                // only through cancel and cancelMessage.
                TraceLog.LogException(e);

                cancel = true;
                cancelMessage = e.Message;

                return parameters;
            }
        }

        protected override void Prepare()
        {
            
        }
    }
}
