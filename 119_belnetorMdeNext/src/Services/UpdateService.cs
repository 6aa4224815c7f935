/*
 * Downloads the app package from the server and reads server version strings. Initialize must run
 * before DownloadAPK, which uses the request provider passed there. The version queries use the
 * base class's HttpRequestProvider and return null on any failure.
 */
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data.Services;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Forms;
using Xamarin.Essentials;
using System.Net.Http.Headers;
using System.Net.Http;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Services
{
  /// <summary>
  /// Shape of the JSON read by GetMdeNextServerVersion.
  /// </summary>
  public class VersionResponse
  {
    public string Version { get; set; }
  }
  public class UpdateService : BaseDataProvider
  {
    IHttpRequestProvider _requestProvider;
    string _appName;
    string _appVersion;
    public UpdateService(INavigation navigation) : base(navigation)
    {

    }

    /// <summary>
    /// Stores the app name, version and provider that DownloadAPK uses; until this runs
    /// _requestProvider is null.
    /// </summary>
    public void Initialize(string appName, string appVersion, IHttpRequestProvider requestProvider)
    {
      _appName = appName;
      _appVersion = appVersion;
      _requestProvider = requestProvider;
    }

    public string GetLocalStoragePath()
    {
      return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
    }

    /// <summary>
    /// Replaces any earlier download at "&lt;LocalApplicationData&gt;/belnetor.mde.next.apk" and
    /// streams into it with progress and cancellation. ApiCallEnded fires even when an error is
    /// rethrown.
    /// </summary>
    public async Task DownloadAPK(IProgress<float> progress, CancellationToken cancellationToken = default)
    {
      try
      {
        _requestProvider.ApiCallStared?.Invoke();
        var request = new ApkRequest
        {
          AppName = _appName,
          AppVersion = _appVersion
        };
        string endPoint = $"{SettingsService.Host}/api/update/GetAPK/{SettingsService.SelectedConnection.Name}";
        string localPath = Path.Combine(GetLocalStoragePath(), "belnetor.mde.next.apk");

        if (File.Exists(localPath))
          File.Delete(localPath);

        using var client = new HttpClient();
        client.Timeout = TimeSpan.FromMinutes(10);
        // FileShare.None keeps the file exclusively open until the download finishes.
        using var file = new FileStream(localPath, FileMode.Create, FileAccess.Write, FileShare.None);
        await _requestProvider.DownloadAsync(endPoint, request, file, progress, cancellationToken);
      }
      catch (Exception ex)
      {
        throw;
      }
      finally
      {
        _requestProvider.ApiCallEnded?.Invoke();
      }

    }

    public async Task<string> GetServerVersionAPK()
    {
      try
      {
        string endPoint = $"{SettingsService.Host}/api/update/GetVersionAPK/{SettingsService.SelectedConnection.Name}";

        return await HttpRequestProvider.GetAsync<string>(endPoint);
      }
      catch (Exception ex)
      {
        return null;
      }

    }

    public async Task<string> GetMdeNextServerVersion()
    {
      try
      {
        // No connection name in this URL, unlike the APK endpoints.
        string endPoint = $"{SettingsService.Host}/api/update/GetMdeNextServerVersion";

        VersionResponse result = await HttpRequestProvider.GetAsync<VersionResponse>(endPoint);
        return result?.Version;
      }
      catch (Exception ex)
      {
        return null;
      }

    }



  }

  /// <summary>
  /// Request body sent to GetAPK with the values from Initialize.
  /// </summary>
  public class ApkRequest
  {
    public string AppName { get; set; }
    public string AppVersion { get; set; }
  }
}
