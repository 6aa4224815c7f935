/*
 * Macro that checks which of the given Kennzeichen values already exist as MDE document types in
 * abaMdeBelegarten. Each value is unquoted and looked up, and each hit is collected as
 * "Bezeichnung (Kennzeichen)". If at least one exists, the macro cancels and lists the hits in the
 * message. A cancel therefore reports existing entries, while an exception also cancels but
 * carries its own message instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegartenTemplateImportValidator : MacroProcessBase
    {
        protected override string Name => "MdeBelegartenTemplateImportValidator";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                var listExists = new List<string>();

                if (!parameters.Any(p => p.Name == "Kennzeichen")) throw new ArgumentNullException("Kennzeichen");
                var kennzeichen = parameters.TryGetItem("Kennzeichen");

                kennzeichen.ValueList.ForEach(v =>
                {
                    MdeBelegart item = null;

                    // A lookup that throws counts as not found, so one failing value does not stop
                    // the check of the others.
                    try
                    {
                        item = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), v.Value.FormatUnQuoted(), false, "abaMdeBelegarten");
                    }
                    catch (Exception)
                    {
                        ;
                    }

                    if (item != null)
                        listExists.Add(item.Bezeichnung+" ("+item.Kennzeichen+")");
                });

                // Example: for values A and B where only A exists with Bezeichnung X, this gives
                // cancel = true and the message "X (A)".
                if (listExists.Count > 0)
                {
                    cancel = true;
                    cancelMessage = string.Join(", ", listExists);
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
