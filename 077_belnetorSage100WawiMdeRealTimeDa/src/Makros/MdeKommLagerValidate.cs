/*
 * Checks whether a KommLager's existing Freigabe stands in the way. It loads the
 * MdeKommLagerProperty for _Id. When SollbelegeLoeschen is set and Freigabe Belege still exist, it
 * returns with the prepared message and cancel set.
 */
using System;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeKommLagerValidate : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeKommLagerValidate"; } }


        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "_Id")) throw new ArgumentNullException("_Id");

                int id = ((DataContainerSet<NamedParameter>)parameters).TryGetItem("_Id").Value.ToInt32();
                // Get takes a list of ids; only the first result is used for the single _Id.
                var kommLager = MdeKommLagerPropertyData.Get(
                    Mandant.MainDevice.RealConnection(), 
                    Mandant.MainDevice.RealTransaction(),
                    Mandant.Id, 
                    new[] { id }
                ).FirstOrDefault();

                if (!ValidateFreigabeInBearbeitung(kommLager)) cancelMessage = "Vorhandene Freigabe ist in Bearbeitung. Mit Betätigen der Schaltfläche 'Fortsetzen' wird die Freigabe gelöscht und neu erstellt.";

                // cancel is derived from the message instead of being set next to it, so any
                // non-blank message cancels and a passed check leaves cancel false.
                cancel = !string.IsNullOrWhiteSpace(cancelMessage);
                return parameters;
            }
            catch (Exception e)
            {
                cancel = true;
                cancelMessage = e.Message;
                return parameters;
            }
        }


        /// <summary>
        /// Returns true when SollbelegeLoeschen is null or false, without looking up any Belege.
        /// Only when it is true does it fetch the Freigabe Belege through FreigabeHelperKommLager
        /// with the third argument true, and then it passes only if that list is empty.
        /// </summary>
        private bool ValidateFreigabeInBearbeitung(MdeKommLagerProperty kommLager)
        {
            if (!kommLager.SollbelegeLoeschen.HasValue || !kommLager.SollbelegeLoeschen.Value) return true; //lt. Anforderung wird der Beleg "ausgetragen", d.h. das der Beleg offen ist, 
                                                                                                            //stellt keine Behinderung dar, den KommLager mit confirm() = true wieder erfolgreich zu freigeben

            var mdeBelege = FreigabeHelperKommLager.GetFreigabeBelege(Mandant, kommLager, true);
            return !mdeBelege.Any();
        }



        protected override void Prepare()
        {
        }
    }
}
