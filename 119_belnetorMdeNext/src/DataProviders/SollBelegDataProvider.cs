/*
 * Wraps the Soll-Beleg service calls for locking, existence checks, releasing and fetching
 * position status or the next position. Each call is made only while SettingsService.Online is
 * set. Every method catches the service's exceptions so none reach the caller, and most show them
 * through DialogService. Offline, the bool checks answer true, the list queries answer null and
 * the release calls do nothing.
 */
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Services;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace belnetor.Mde.Next.DataProviders
{
  internal class SollBelegDataProvider : BaseDataProvider
  {
    readonly SollBelegService _service;
    public SollBelegDataProvider(INavigation navigation) : base(navigation)
    {
      _service = new SollBelegService(navigation);
    }
    public async Task<bool> LockSollBeleg(int sessionId, string machineId, long mdeBelId)
    {
      // Stays true when offline, so an offline device treats the Beleg as locked; only a thrown
      // exception turns it false.
      var ok = true;
      try
      {
        if (SettingsService.Online)
          return await _service.LockSollBeleg(sessionId, machineId, mdeBelId);
      }
      catch (Exception ex)
      {
        ok = false;
        await DialogService.ShowErrorAsync(ex);
      }
      return ok;
    }
    public async Task<bool> LockSollBelegPosition(MdeBelegPosition sollBelPos, bool sient = false)
    {
      var ok = true;
      try
      {
        if (SettingsService.Online)
          return await _service.LockSollBelegPosition(sollBelPos, sient);
      }
      catch (Exception ex)
      {
        ok = false;
        // With sient set, a failed position lock returns false without any dialog, so background
        // locking can go on.
        if (sient)
          return ok;// nice to have, not crucial
        await DialogService.ShowErrorAsync(ex);
      }
      return ok;
    }
    public async Task<bool> IsSollBelegExist(MdeBeleg sollBeleg, bool sient = false)
    {
      // Offline the check answers true, so the Beleg counts as existing; sient only decides
      // whether a failure shows a dialog and is not passed to the service.
      var ok = true;
      try
      {
        if (SettingsService.Online)
          return await _service.IsSollBelegExist(sollBeleg);
      }
      catch (Exception ex)
      {
        ok = false;
        if (sient)
          return ok;// nice to have, not crucial
        await DialogService.ShowErrorAsync(ex);
      }
      return ok;
    }
    public async Task<IEnumerable<MdeBelegPosition>> GetSollBelegPositionsStatus(MdeBeleg sollBeleg)
    {
      try
      {
        if (SettingsService.Online)
          return await _service.GetSollBelegPositionsStatus(sollBeleg);
        // Null means offline or failed; callers must check for it before enumerating.
        return null;
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
        return null;
      }
    }
    public async Task RelieseUnusedLockedSollbelege(MdeBeleg beleg, bool silent = false)
    {
      try
      {
        if (SettingsService.Online)
          await _service.RelieseUnusedLockedSollbelege(beleg, silent);
          // This return runs whether or not the service was called; offline the method sends
          // nothing.
          return;
      }
      catch (Exception ex)
      {
        // The silent flag is only handed to the service; an exception caught here still shows the
        // error dialog.
        await DialogService.ShowErrorAsync(ex);
      }
    }
    public async Task RelieseSollBeleg(MdeBeleg sollBeleg, bool silent = false)
    {
      try
      {
        if (SettingsService.Online)
          await _service.RelieseSollBeleg(sollBeleg, silent);
          return;
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
      }
    }
    public async Task RelieseSollBelegPosition(MdeBelegPosition sollBelPos, bool silent = false)
    {
      try
      {
        if (SettingsService.Online)
          await _service.RelieseSollBelegPosition(sollBelPos, silent);
          return;
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
      }
    }
    public async Task RelieseSollBelegPositionen(MdeBeleg sollBeleg, bool silent = false)
    {
      try
      {
        if (SettingsService.Online)
          await _service.RelieseSollBelegPositionen(sollBeleg, silent);
          return;
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
      }
    }
    public async Task<IEnumerable<NextSollPositionItem>> GetNextSollPosition(NextSollPositionRequestItem request)
    {
      try
      {
        if (SettingsService.Online)
          return await _service.GetNextSollPosition(request);
        // As with the status query, null stands for both offline and a failed request.
        return null;
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
        return null;
      }
    }
  }
}
