/*
 * Reads and writes the global MdeConfigItem through /api/configurations. GetAsync takes the route
 * keys (Tree, Token, Property) from a freshly constructed item, fetches the stored item and
 * decrypts it before returning it. SaveAsync posts the item as given and has no try/catch, so
 * exceptions reach the caller.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
    public class GlobalConfigService : BaseDataProvider
    {
        public GlobalConfigService(Xamarin.Forms.INavigation navigation) : base(navigation)
        {
        }

        public async Task<MdeConfigItem> GetAsync()
        {
            MdeConfigItem cfg = new MdeConfigItem();
            // The route keys come from the defaults of a new MdeConfigItem, not from any
            // parameter.
            string endPoint = $"{SettingsService.Host}/api/configurations/{cfg.Tree}/{cfg.Token}/{cfg.Property}";
            cfg = await HttpRequestProvider.GetAsync<MdeConfigItem>(endPoint, "");
            if (cfg == null)
                return null;

            // Decrypt runs only on a non-null response, so callers receive the item in its
            // decrypted form.
            cfg.Decrypt();
            return cfg;
        }

        public Task SaveAsync(MdeConfigItem cfg)
        {
            string endPoint = $"{SettingsService.Host}/api/configurations";
            return HttpRequestProvider.PostAsync<MdeConfigItem>(endPoint, cfg);
        }
    }
}
