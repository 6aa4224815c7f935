/*
 * Reads and saves time-feedback batches through the online service, or straight in the local
 * database for the current Mandant while SettingsService.Online is false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
  public class ZeitRueckmeldungenDataProvider : BaseDataProvider
  { 
    private readonly ZeitRueckmeldungenService _service;

    public ZeitRueckmeldungenDataProvider(INavigation navigation)
      : base(navigation)
    {
      _service = new ZeitRueckmeldungenService(navigation);
    }

    public async Task<IEnumerable<MdeRueckmeldungBatchItem>> GetStartedBatches(string mitarbeiterNummer)
    {
      // With no try/catch here, a service or database failure reaches the caller.
      if (SettingsService.Online)
        return await _service.GetStartedBatches(mitarbeiterNummer);
      return MdeRueckmeldungenData.GetStartetBatches(SettingsService.LocalConnection, (IDbTransaction)null, SettingsService.Mandant, mitarbeiterNummer);
    }

    public async Task SaveBatch(MdeRueckmeldungBatchItem batchItem)
    {
      try
      {
        if (SettingsService.Online)
        {
          await _service.SaveBatch(batchItem);
          // Returning here keeps an online save from also being written locally.
          return;
        }
        MdeRueckmeldungenData.SaveBatch(SettingsService.LocalConnection, (IDbTransaction)null, SettingsService.Mandant, batchItem);
      }
      catch (Exception ex)
      {
        // Failures are only shown as a message and not rethrown, so the caller cannot tell a
        // failed save from a finished one.
        await DialogService.ShowInfoAsync(ex.Message);
      }
    }
  }
}
