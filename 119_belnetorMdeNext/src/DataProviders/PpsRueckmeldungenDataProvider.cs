/*
 * Gets the reported quantity for a position of a document from PpsRueckmeldungenService; there is
 * no local source, and exceptions are not caught here.
 */
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class PpsRueckmeldungenDataProvider : BaseDataProvider
    {
        private readonly PpsRueckmeldungenService _rueckmeldungenService;

        public PpsRueckmeldungenDataProvider(INavigation navigation) : base(navigation)
        {
            _rueckmeldungenService = new PpsRueckmeldungenService(navigation);
        }

        /// <summary>
        /// Offline the result is always 0, so callers cannot tell a quantity of zero from data that
        /// is not available.
        /// </summary>
        public async Task<decimal> GetGemeldeteMenge(int faBelId, int faBelPosId, string artikel, int auspraegungId, short typ)
        {
            if (SettingsService.Online)
                return await _rueckmeldungenService.GetGemeldeteMenge(faBelId, faBelPosId, artikel, auspraegungId, typ);
            else
                return 0;
        }
    }
}
