/*
 * Runs one of two Lagerbestandsgrenzen macro actions, chosen by the _Method parameter.
 * LagerbestandsgrenzenCreate passes ten From/To range bounds to
 * LagerbestandsgrenzenManager.Create, and LagerbestandsgrenzenDelete passes the ID of the selected
 * row to Delete. Any exception sets cancel to true and carries its message back to the caller. The
 * incoming parameters are returned in every case.
 */
using System.Linq;
using belnetor.Sage100.Wawi.Extension.BusinessLogic;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Extension.RealTimeData
{
    public class MacroProcessLagerbestandsgrenzen : MacroProcessBase
    {
        #region Properties

        protected override string Name => "Lagerbestandsgrenzen";

        #endregion

        protected override void Prepare()
        {

        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // Reset first so that a successful run reports no cancel state.
                cancel = false;
                cancelMessage = string.Empty;
                var method = parameters.TryGetItem("_Method").Value;
                // The manager is built before the switch, so it is created even when _Method
                // matches neither case; in that case nothing else happens.
                var lagerbestandsgrenzenManager = new LagerbestandsgrenzenManager(Mandant);
                switch (method)
                {
                    case "LagerbestandsgrenzenCreate":
                        var artikelVon = parameters.TryGetItem("_ArtikelVon")?.Value;
                        var artikelBis = parameters.TryGetItem("_ArtikelBis")?.Value;
                        var standortVon = parameters.TryGetItem("_StandortVon")?.Value;
                        var standortBis = parameters.TryGetItem("_StandortBis")?.Value;
                        // The zone bounds fall back to an empty string when no parameter with that
                        // name exists, compared case-insensitively, whereas the other bounds are
                        // passed as null when TryGetItem yields no item.
                        var kommissionierzonenVon = parameters.Any(i => i.Name.ToLower() == "_kommissionierzonevon") ? parameters.TryGetItem("_KommissionierzoneVon")?.Value : "";
                        var kommissionierzonenBis = parameters.Any(i => i.Name.ToLower() == "_kommissionierzonebis") ? parameters.TryGetItem("_KommissionierzoneBis")?.Value : "";
                        var lagerkennungenVon = parameters.TryGetItem("_LagerkennungVon")?.Value;
                        var lagerkennungenBis = parameters.TryGetItem("_LagerkennungBis")?.Value;
                        var kurzbezeichnungsnummernVon = parameters.TryGetItem("_KurzbezeichnungVon")?.Value;
                        var kurzbezeichnungsnummernBis = parameters.TryGetItem("_KurzbezeichnungBis")?.Value;
                        lagerbestandsgrenzenManager.Create(artikelVon, artikelBis, standortVon, standortBis, kommissionierzonenVon, kommissionierzonenBis,
                            lagerkennungenVon, lagerkennungenBis,
                            kurzbezeichnungsnummernVon, kurzbezeichnungsnummernBis);
                        break;
                    case "LagerbestandsgrenzenDelete":
                        // The ID is taken from the parameter addressed to the currently selected
                        // index of the calling list, and it is null if that item is not present.
                        var id = parameters.TryGetItem("$Me($IndexSelected).ID")?.Value;
                        lagerbestandsgrenzenManager.Delete(id);
                        break;
                }

            }
            catch (System.Exception ex)
            {
                // Errors from either manager call end up here instead of propagating, so the
                // caller sees them only through cancel and cancelMessage.
                cancel = true;
                cancelMessage = ex.Message;
            }
            return parameters;
        }
    }
}
