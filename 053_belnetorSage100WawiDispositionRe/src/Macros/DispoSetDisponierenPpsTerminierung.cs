/*
 * Recomputes a production order's target start, target end and delivery date from whichever date
 * the user edited, then writes all three back into the parameters. "EditSollstart" puts the end
 * the PPS replenishment days after the start. "EditSollende" puts the start that many days before
 * the end. In both cases the delivery date follows the end by the quality-assurance days, and any
 * other method leaves the dates as they were read.
 */
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoSetDisponierenPpsTerminierung : MacroProcessBase
    {
        protected override string Name => nameof(DispoSetDisponierenPpsTerminierung);

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Success is set up front, and only the catch block switches it to a cancel.
                cancel = false;
                cancelMessage = string.Empty;

                var method = ConversionHelper.ToString(parameters.TryGetItem("_Method")?.Value);
                var sollstart = ConversionHelper.ToDateTime(parameters.TryGetItem("_Sollstart")?.Value);
                var sollende = ConversionHelper.ToDateTime(parameters.TryGetItem("_Sollende")?.Value);
                var liefertermin = ConversionHelper.ToDateTime(parameters.TryGetItem("_Liefertermin")?.Value);
                var wiederbeschaffungszeit = ConversionHelper.ToInt32(parameters.TryGetItem("_Wiederbeschaffungszeit")?.Value);
                var ppsWiederbeschaffungszeit = ConversionHelper.ToInt32(parameters.TryGetItem("_PpsWiederbeschaffungszeit")?.Value);
                var qualitaetsschlussTage = ConversionHelper.ToInt32(parameters.TryGetItem("_Qualitaetssicherungszeit")?.Value);

                if (string.IsNullOrEmpty(method)) throw new ArgumentNullException($"Paramenter '_Method' nicht initialisiert.");
                if (string.IsNullOrEmpty(sollstart.ToString())) throw new ArgumentNullException($"Paramenter '_Sollstart' nicht initialisiert.");
                if (string.IsNullOrEmpty(sollende.ToString())) throw new ArgumentNullException($"Paramenter '_Sollende' nicht initialisiert.");
                if (string.IsNullOrEmpty(liefertermin.ToString())) throw new ArgumentNullException($"Paramenter '_Liefertermin' nicht initialisiert.");
                if (string.IsNullOrEmpty(wiederbeschaffungszeit.ToString())) throw new ArgumentNullException($"Paramenter '_Wiederbeschaffungszeit' nicht initialisiert.");
                if (string.IsNullOrEmpty(ppsWiederbeschaffungszeit.ToString())) throw new ArgumentNullException($"Paramenter '_PpsWiederbeschaffungszeit' nicht initialisiert.");
                if (string.IsNullOrEmpty(qualitaetsschlussTage.ToString())) throw new ArgumentNullException($"Paramenter '_Qualitaetssicherungszeit' nicht initialisiert.");


                // Method names are compared case-sensitively, and an unmatched name skips both
                // cases without raising an error.
                switch (method)
                {
                    case "EditSollstart":
                        // With ppsWiederbeschaffungszeit 10 and qualitaetsschlussTage 3, a start
                        // on day D gives an end on D+10 and a delivery date on D+13.
                        sollende = sollstart.AddDays(ppsWiederbeschaffungszeit);
                        liefertermin = sollende.AddDays(qualitaetsschlussTage);
                        break;

                    case "EditSollende":
                        // The days are negated so that the start lands before the end. With 10
                        // days, an end on day D gives a start on D-10, and with 3 quality days the
                        // delivery date is D+3.
                        sollstart = sollende.AddDays((ppsWiederbeschaffungszeit * -1));
                        liefertermin = sollende.AddDays(qualitaetsschlussTage);
                        break;
                }

                // The dates go back as year-month-day strings rather than DateTime values. The
                // "##" format writes month 3 and day 7 as "3" and "7", not "03" and "07". These
                // writes index the parameters without a null check, so all three date parameters
                // must exist.
                parameters.TryGetItem("_Sollstart").Value = $"{sollstart.Year}-{sollstart.Month.ToString("##")}-{sollstart.Day.ToString("##")}";
                parameters.TryGetItem("_Sollende").Value = $"{sollende.Year}-{sollende.Month.ToString("##")}-{sollende.Day.ToString("##")}";
                parameters.TryGetItem("_Liefertermin").Value = $"{liefertermin.Year}-{liefertermin.Month.ToString("##")}-{liefertermin.Day.ToString("##")}";

                return parameters;
            }
            catch (System.Exception ex)
            {
                // Conversion errors, the checks above and a missing date parameter during
                // write-back all end here with the exception text as the cancel message.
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
