/*
 * Reads the serial-number stock for an article, variant and place from SeriennummerService when
 * online; offline there is no local source and an empty sequence is returned.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    public class SeriennummerDataProvider : BaseDataProvider
    {
        private readonly SeriennummerService _service;

        public SeriennummerDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new SeriennummerService(navigation);
        }

        public async Task<IEnumerable<SeriennummerItem>> GetLagerbestand(string artikel, int auspraegungId, int platzId)
        {
            try
            {
                if (SettingsService.Online)
                    return await _service.GetLagerbestand(artikel, auspraegungId, platzId);
                else
                    return Enumerable.Empty<SeriennummerItem>();
            }
            catch (Exception exc)
            {
                // After an online failure the message is shown and null is returned, while offline
                // gives an empty sequence, so null means an error occurred.
                await DialogService.ShowInfoAsync(exc.Message);
                return null;
            }
        }
    }
}
