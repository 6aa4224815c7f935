/*
 * Macro that deletes the ELBELORProtokollData entries of the current Mandant whose BelegId matches
 * each BelID value passed in. It returns the input parameters and reports any failure through
 * cancel and cancelMessage.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.Macros
{
    #region Using directives

    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Logging;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
    using Renlarex.Shared.RealTimeData.Common;
    using System;

    #endregion

    public class FehlerReset : MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "FehlerReset";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                // A missing BelID parameter throws here, and the catch below turns it into a
                // cancel with the message BelID.
                var belCol = parameters.TryGetItem("BelID") ?? throw new ArgumentException("BelID");

                // Each value is unquoted and converted to Int32 before it goes into the filter
                // text, so the filter holds a plain integer. One delete call runs per value, and
                // an exception stops the loop at that value.
                belCol.ValueList.ForEach((Action<NamedParameter>)(v =>
                    ELBELORProtokollData.Delete(this.Mandant, (short)-1, 250204101, $"BelegId = {v.Value.FormatUnQuoted().ToInt32()}")));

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
