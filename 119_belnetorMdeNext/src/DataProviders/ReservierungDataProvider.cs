/*
 * Fetches ReservierungItem entries for an article, variant id and place id from
 * ReservierungService; there is no local store, so offline the result is a new empty list.
 */
using belnetor.Mde.Next.Data.Item;
using belnetor.Mde.Next.Services;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class ReservierungDataProvider : BaseDataProvider
    {
        private readonly ReservierungService _rsvService;

        public ReservierungDataProvider(INavigation navigation) : base(navigation)
        {
            _rsvService = new ReservierungService(navigation);
        }

        public async Task<IEnumerable<ReservierungItem>> Get(string artikel, int auspraegungId, int platzId)
        {
            if (SettingsService.Online)
                return await _rsvService.GetReservierungen(artikel, auspraegungId, platzId);
            else
                return new List<ReservierungItem>();
        }
    }
}
