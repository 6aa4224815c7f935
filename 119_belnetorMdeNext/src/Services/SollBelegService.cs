/*
 * Client for the server's mdesollbeleg API that locks, releases and queries Soll-Beleg documents
 * and their positions. Each call builds its URL from Host, the selected connection's Name and a
 * query string. In that query string, machine id and user name are URL-encoded. A missing MdeUser
 * or SelectedConnection throws inside the try and ends in the generic error path. No method
 * rethrows. ApiException status codes map to specific messages: 404 gives not found and 403 gives
 * locked, and other errors are shown as they are. Methods with a silent flag show a non-blocking
 * info through a new MdeBaseViewModel instead of an error dialog.
 */
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Services
{
  public class SollBelegService : BaseDataProvider
  {
    public SollBelegService(INavigation navigation): base(navigation) { }

    /// <summary>
    /// Returns true once the server accepts the lock and false after any failure has been shown.
    /// </summary>
    public async Task<bool> LockSollBeleg(int sessionId, string machineId, long mdeBelId)
    {
      bool ok = true;
      try
      {
        // E.g. sessionId 5, machineId "MDE 01" and mdeBelId 42 give
        // "?sessionId=5&machineId=MDE+01&mdeBelId=42&user=...", since WebUtility.UrlEncode turns
        // spaces into "+".
        string qry = $"?sessionId={sessionId}&machineId={WebUtility.UrlEncode(machineId)}&mdeBelId={mdeBelId}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/lockBeleg/{SettingsService.SelectedConnection.Name}{qry}";
        await HttpRequestProvider.PostAsync(endPoint, null);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
           await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        else if (rex.StatusCode == HttpStatusCode.Forbidden)
          await DialogService.ShowErrorAsync(AppResources.SollbelegLocked);
        else
          await DialogService.ShowErrorAsync(rex);
        return false;
      }
      catch (Exception ex)
      {
        // Any other failure, including a missing user or connection, is shown and reported as
        // false.
        ok = false;
        await DialogService.ShowErrorAsync(ex);
        return false;
      }
      return ok;
    }

    /// <summary>
    /// Locks one position, addressed by session, machine, document and position id. Silent swaps
    /// the blocking dialog for an info message.
    /// </summary>
    public async Task<bool> LockSollBelegPosition(MdeBelegPosition sollBelPos, bool silent = false)
    {
      bool ok = true;
      try
      {
        string qry = $"?sessionId={sollBelPos.SessionID}&machineId={WebUtility.UrlEncode(sollBelPos.MachineID)}&mdeBelId={sollBelPos.MdeBelID}&mdeBelPosId={sollBelPos.MdeBelPosID}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/lockBelegposition/{SettingsService.SelectedConnection.Name}{qry}";
        await HttpRequestProvider.PostAsync(endPoint, null);
      }
      catch (ApiException rex)
      {
        // 404 and 403 are treated alike: the position is reported as locked and false is returned
        // in both modes.
        if (rex.StatusCode == HttpStatusCode.NotFound || rex.StatusCode == HttpStatusCode.Forbidden)
        {
          if (silent)
          {
            new MdeBaseViewModel(Navigation).ShowInfo(AppResources.ErrSollBelegPositionGesperrt);
            return false;
          }
          else
            await DialogService.ShowErrorAsync(AppResources.ErrSollBelegPositionGesperrt);
          return false;
        }
        else
        {
          if (silent)
          {
            new MdeBaseViewModel(Navigation).ShowInfo(rex.Message);
            return ok;
          }
          else
            await DialogService.ShowErrorAsync(rex);
          return false;
        }
      }
      catch (Exception ex)
      {
        // In silent mode an unexpected exception returns false with nothing shown.
        ok = false;
        if (silent)
          return ok;
        else
          await DialogService.ShowErrorAsync(ex);
      }
      return ok;
    }

    /// <summary>
    /// Returns the server's status list for the document's positions, or null after an error has
    /// been shown, so callers must handle null.
    /// </summary>
    public async Task<IEnumerable<MdeBelegPosition>> GetSollBelegPositionsStatus(MdeBeleg sollBeleg)
    {
      try
      {
        string qry = $"?sessionId={sollBeleg.SessionID}&machineId={WebUtility.UrlEncode(sollBeleg.MachineID)}&mdeBelId={sollBeleg.MdeBelID}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/getsollbelegpositionsstatus/{SettingsService.SelectedConnection.Name}{qry}";
        return await HttpRequestProvider.GetAsync<IEnumerable<MdeBelegPosition>>(endPoint);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        }
        else
          await DialogService.ShowErrorAsync(rex);
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
      }
      
      return null;
    }

    /// <summary>
    /// Sends only the document's MdeBelegkennzeichen and the user, with no session, machine or
    /// document id.
    /// </summary>
    public async Task RelieseUnusedLockedSollbelege(MdeBeleg beleg, bool silent = false)
    {
      try
      {
        string qry = $"?mdeBelegKennzeichen={beleg.MdeBelegkennzeichen}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/relieseUnusedLockedBelege/{SettingsService.SelectedConnection.Name}{qry}";
        await HttpRequestProvider.PostAsync(endPoint, null);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          if (silent)
          {
            new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
            return;
          }
          else
            await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        }
        else if (silent)
          new MdeBaseViewModel(Navigation).ShowInfo(rex.Message);
        else
          await DialogService.ShowErrorAsync(rex);
      }
      catch (Exception ex)
      {
        // In silent mode even unexpected exceptions surface as the not-found info text.
        if (silent)
        {
          new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
          return;
        }
        else
          await DialogService.ShowErrorAsync(ex);
      }
    }

    /// <summary>
    /// Releases a document using the same ids as LockSollBeleg. Release methods return nothing, so
    /// callers cannot tell whether the release succeeded.
    /// </summary>
    public async Task RelieseSollBeleg(MdeBeleg sollBeleg, bool silent = false)
    {
      try
      {
        string qry = $"?sessionId={sollBeleg.SessionID}&machineId={WebUtility.UrlEncode(sollBeleg.MachineID)}&mdeBelId={sollBeleg.MdeBelID}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/relieseBeleg/{SettingsService.SelectedConnection.Name}{qry}";
        await HttpRequestProvider.PostAsync(endPoint, null);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          if (silent)
          {
            new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
            return;
          }
          else
            await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        }
        else if (silent)
          new MdeBaseViewModel(Navigation).ShowInfo(rex.Message);
        else
          await DialogService.ShowErrorAsync(rex);
      }
      catch (Exception ex)
      {
        if (silent)
        {
          new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
          return;
        }
        else
          await DialogService.ShowErrorAsync(ex);
      }
    }

    /// <summary>
    /// Sends no user. False comes back both when the server answers false and when the request
    /// fails, so false alone does not separate the two.
    /// </summary>
    public async Task<bool> IsSollBelegExist(MdeBeleg sollBeleg)
    {
      bool exist = false;

      try
      {
        string qry = $"?sessionId={sollBeleg.SessionID}&machineId={WebUtility.UrlEncode(sollBeleg.MachineID)}&mdeBelId={sollBeleg.MdeBelID}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/isSollBelegExist/{SettingsService.SelectedConnection.Name}{qry}";
        exist = await HttpRequestProvider.GetAsync<bool>(endPoint);
      }
      catch(ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        }
        else
          await DialogService.ShowErrorAsync(rex);
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
      }

      return exist;
    }

    /// <summary>
    /// Counterpart to LockSollBelegPosition, addressed by the same four ids.
    /// </summary>
    public async Task RelieseSollBelegPosition(MdeBelegPosition sollBelPos, bool silent = false)
    {
      try
      {
        string qry = $"?sessionId={sollBelPos.SessionID}&machineId={WebUtility.UrlEncode(sollBelPos.MachineID)}&mdeBelId={sollBelPos.MdeBelID}&mdeBelPosId={sollBelPos.MdeBelPosID}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/relieseBelegPosition/{SettingsService.SelectedConnection.Name}{qry}";
        await HttpRequestProvider.PostAsync(endPoint, null);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          if (silent)
          {
            new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
            return;
          }
          else
            await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        }
        else if (silent)
          new MdeBaseViewModel(Navigation).ShowInfo(rex.Message);
        else
          await DialogService.ShowErrorAsync(rex);
      }
      catch (Exception ex)
      {
        if (silent)
        {
          new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
          return;
        }
        else
          await DialogService.ShowErrorAsync(ex);
      }
    }

    /// <summary>
    /// Keyed by document ids only, with no position id.
    /// </summary>
    public async Task RelieseSollBelegPositionen(MdeBeleg sollBeleg, bool silent = false)
    {
      try
      {
        string qry = $"?sessionId={sollBeleg.SessionID}&machineId={WebUtility.UrlEncode(sollBeleg.MachineID)}&mdeBelId={sollBeleg.MdeBelID}&user={WebUtility.UrlEncode(SettingsService.MdeUser.UserName)}";
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/relieseBelegPositionen/{SettingsService.SelectedConnection.Name}{qry}";
        await HttpRequestProvider.PostAsync(endPoint, null);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          if (silent)
          {
            new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
            return;
          }
          else
            await DialogService.ShowErrorAsync(AppResources.SollbelegNotFound);
        }
        else if (silent)
          new MdeBaseViewModel(Navigation).ShowInfo(rex.Message);
        else
          await DialogService.ShowErrorAsync(rex);
      }
      catch (Exception ex)
      {
        if (silent)
        {
          new MdeBaseViewModel(Navigation).ShowInfo(AppResources.SollbelegNotFound);
          return;
        }
        else
          await DialogService.ShowErrorAsync(ex);
      }
    }

    /// <summary>
    /// Posts the request object as the body instead of a query string. Only a 404 ApiException
    /// shows a message; other ApiExceptions return null with nothing shown.
    /// </summary>
    public async Task<IEnumerable<NextSollPositionItem>> GetNextSollPosition(NextSollPositionRequestItem request)
    {
      try
      {
        string endPoint = $"{SettingsService.Host}/api/mdesollbeleg/nextsollposition/{SettingsService.SelectedConnection.Name}";
        return await HttpRequestProvider.PostAsync<IEnumerable<NextSollPositionItem>>(endPoint, request);
      }
      catch (ApiException rex)
      {
        if (rex.StatusCode == HttpStatusCode.NotFound)
        {
          await DialogService.ShowErrorAsync(AppResources.SollbelegNotFoundSaveBeleg);
        }
      }
      catch (Exception ex)
      {
        await DialogService.ShowErrorAsync(ex);
      }

      return null;
    }
  }
}
