// Own missing piece of 095's FreigabeManager (RENROZOGlobals.cs): the release state set on the pallet master, which the
// manager's PalettenManager saves in Execute.
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public partial class FreigabeManager
    {
        /// <summary>
        /// Sets the state on the pallet; with requeryNewStatus the state is worked out again from the pallet's batches
        /// and serial numbers (their release tables were changed before). Returns the state the pallet has now.
        /// </summary>
        private FreigabeStatus TrySet(PaletteItem palette, string benutzer, FreigabeStatus freigabeStatus, bool requeryNewStatus)
        {
            if (requeryNewStatus)
            {
                palette.FreigabeStatus = FreigabeStatus.Unset;
                PaletteDataFunctions.InitFreigabeStatus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, benutzer, palette);
            }
            else
                palette.FreigabeStatus = freigabeStatus;

            return palette.FreigabeStatus;
        }
    }
}
