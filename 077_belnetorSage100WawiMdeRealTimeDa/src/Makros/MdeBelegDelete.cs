/*
 * Macro that removes an MDE document. It checks that the three key parameters are present and
 * builds a composite key from them. It then marks the related picking as deleted and deletes the
 * document through the main device's real connection and transaction. Any exception, including a
 * missing parameter, becomes cancel = true with the exception text as message, and the parameters
 * are returned unchanged.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeBelegDelete : MacroProcessBase
    {
        protected override string Name => "MdeBelegDelete";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Presence is checked before reading, so a missing key raises an
                // ArgumentNullException carrying the parameter name, and the catch turns that name
                // into the cancel message.
                if (!parameters.Any(p => p.Name == "_MdeBelId")) throw new ArgumentNullException("_MdeBelId");
                if (!parameters.Any(p => p.Name == "_SessionId")) throw new ArgumentNullException("_SessionId");
                if (!parameters.Any(p => p.Name == "_MachineId")) throw new ArgumentNullException("_MachineId");

                // _MdeBelId goes through long.Parse, so a non-numeric value throws a
                // FormatException, which also ends in a cancel.
                var mdeBelegKey = new MdeBelegKey
                {
                    MachineID = parameters.TryGetItem("_MachineId").Value,
                    SessionID = parameters.TryGetItem("_SessionId").Value.ToInt32(),
                    MdeBelID = long.Parse(parameters.TryGetItem("_MdeBelId").Value)
                };

                // Kommissionierung auf gelöscht setzen
                BuildAbfData.SetKommissionierStatus(Mandant, mdeBelegKey, MdeKommissionierstatus.Geloescht);

                // Beleg löschen
                MdeBelegeData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, mdeBelegKey.SessionID, mdeBelegKey.MachineID, mdeBelegKey.MdeBelID, TableMode.Archive);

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
