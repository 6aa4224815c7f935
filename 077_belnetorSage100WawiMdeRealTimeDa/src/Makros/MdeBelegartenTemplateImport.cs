/*
 * Macro that imports MDE document types for each value of the Kennzeichen parameter, unquoting
 * each value before handing it to the helper. Afterwards it looks up the document type with key
 * "*" in abaMdeBelegarten. It imports "*" as well when that lookup throws, returns null or yields
 * a blank Kennzeichen. Exceptions outside that lookup cancel the macro with their message.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegartenTemplateImport : MacroProcessBase
    {
        protected override string Name => "MdeBelegartenTemplateImport";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "Kennzeichen")) throw new ArgumentNullException("Kennzeichen");
                var kennzeichen = parameters.TryGetItem("Kennzeichen");

                // Imports run in list order, and an exception in any of them stops the remaining
                // ones and reaches the outer catch.
                kennzeichen.ValueList.ForEach(v => MdeBelegartHelper.ImportMdeBelegart(Mandant, v.Value.FormatUnQuoted()));

                // prüfen, ob alle Belegarten vorhanden sind
                MdeBelegart item = null;

                // A failing lookup is swallowed, so it counts like a missing entry and leads to
                // the import of "*" below.
                try
                {
                    item = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), "*", false, "abaMdeBelegarten");
                }
                catch (Exception)
                {
                    ;
                }

                if (item == null || string.IsNullOrWhiteSpace(item.Kennzeichen))
                    MdeBelegartHelper.ImportMdeBelegart(Mandant, "*");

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
