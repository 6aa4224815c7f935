/*
 * Macro that turns the ZaehllistenID parameter values into a semicolon-separated list of count
 * list IDs, stored as _abaZaehllistenIDs. Positive values are taken as given, without duplicates.
 * Any value of zero or less adds all unprocessed count lists from
 * InventurBelegData.GetUnverarbeitet that are not yet in the list.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Lager.Inventur;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeInventurUebernahmeInitZaehllisten : MacroProcessBase
    {
        protected override string Name => "MdeInventurUebernahmeInitZaehllisten";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "ZaehllistenID")) return parameters;

                var zaehllistenIDparameterList = parameters.TryGetItem("ZaehllistenID").ValueList;
                var zaehllisten = new List<int>();

                // Example: the values "5", "5" and "0" give 5 once here; if 8 and 9 are
                // unprocessed, the loop below then appends them, giving "5;8;9".
                zaehllisten.AddRange(zaehllistenIDparameterList
                    .Where(b => b.Value.FormatUnQuoted().ToInt32() > 0)
                    .Select(b => b.Value.FormatUnQuoted().ToInt32())
                    .Distinct());

                foreach (var zaehllisteIDparameter in zaehllistenIDparameterList.Where(b => b.Value.FormatUnQuoted().ToInt32() <= 0))
                {
                    // The Contains filter reads the growing list, so with several non-positive
                    // values only the first pass adds unprocessed IDs and later passes add nothing
                    // new.
                    zaehllisten.AddRange(InventurBelegData.GetUnverarbeitet(Mandant, false)
                        .Where(b => !zaehllisten.Contains(b.ZaehllisteID))
                        .Select(b => b.ZaehllisteID));
                }

                parameters.SetParameter("_abaZaehllistenIDs", string.Join(";", zaehllisten));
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
