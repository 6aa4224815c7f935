/*
 * Macro that uses FeiertagManager to check whether the date in _Fixtermin is a holiday for the
 * address in _A1AdressNr. On a hit it sets _FixterminFeiertag to -1 in the input parameters, which
 * it then returns. The check is also told whether the capture type in _Erfassungsart is
 * Auftragsbestaetigung.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    #region Using directives

    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.OfficeLine.Wawi.Tools;
    using Renlarex.Shared.RealTimeData.Common;

    using System;

    #endregion

    public class FixterminValidateFeiertag : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "FixterminValidateFeiertag";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            cancelMessage = string.Empty;

            try
            {
                // If any of these three parameters is absent, or its value does not convert, the
                // exception reaches the catch below and becomes a cancel.
                DateTime fixtermin = parameters.TryGetItem("_Fixtermin").Value.ToDateTime();
                int abaKundenNr = parameters.TryGetItem("_A1AdressNr").Value.ToInt32();
                Erfassungsart erfassungsart = (Erfassungsart)parameters.TryGetItem("_Erfassungsart").Value.ToInt16();
                var feiertagManager = new FeiertagManager(this.Mandant);
                if (feiertagManager.ValidateFeiertag(fixtermin, abaKundenNr, erfassungsart == Erfassungsart.Auftragsbestaetigung))
                {
                    // The value -1 follows the short true convention used for flags. When the date
                    // is not a holiday, _FixterminFeiertag is not touched and keeps whatever value
                    // the caller passed in.
                    parameters.SetParameter("_FixterminFeiertag", -1);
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
    }
}
