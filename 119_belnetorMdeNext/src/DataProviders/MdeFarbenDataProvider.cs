/*
 * Supplies MdeFarbenItemGen items from MdeFarbenService when SettingsService.Online is set,
 * otherwise from MdeFarbenData on SettingsService.LocalConnection; exceptions are not caught and
 * reach the caller.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
    class MdeFarbenDataProvider : BaseDataProvider
    {
        private readonly MdeFarbenService _service;

        public MdeFarbenDataProvider(INavigation navigation) : base(navigation)
        {
            _service = new MdeFarbenService(navigation);
        }

        public async Task<IEnumerable<MdeFarbenItemGen>> Get()
        {
            if (SettingsService.Online)
                return await _service.Get();
            else
                return MdeFarbenData.Get(SettingsService.LocalConnection, null);
        }
    }
}
