/*
 * Keeps the app's device settings in Xamarin.Essentials Preferences; most property getters read
 * the stored value and their setters write it straight back. The selected data connection is the
 * only setting cached in memory. It is stored as encrypted JSON and drives the local SQLite file
 * path, the Mandant and the ManJahr lookup. A settings lock rests on a password held in a global
 * config record fetched from the server. That password is mirrored into Preferences as a fallback
 * when the server cannot be reached. Culture switching and dictionary-based translation lookups
 * also live here.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.Encryption;
using belnetor.Extensions.Http;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using Newtonsoft.Json;
using Xamarin.CommunityToolkit.Helpers;
using Xamarin.Essentials;

namespace belnetor.Mde.Next.Services
{
  public class SettingsService : ISettingsService
  {
    private const string IpAdressKey = "ipAdress";
    private const string PortKey = "port";
    private const string SelectedDataConnectionKey = "selectedDataConnection";
    private const string TraceKey = "trace";
    private const string OnlineKey = "online";
    private const string LoginAutoSyncKey = "loginAutoSync";
    private const string UseSoftwareKeyboardKey = "useSoftwareKeyboard";
    private const string LastUserKey = "lastUser";
    private const string LastArbeitsplatzKey = "lastArbeitsplatz";
    private const string LastLanguageKey = "lastLanguage";

    private const string SettingsPasswordKey = "settingsPassword";

    private MdeConfigItem _mdeGlobalConfig;


    /// <summary>
    /// Derives the SQLite file path from the selected connection's name, e.g. name "Lager_3" gives
    /// "&lt;local storage&gt;/Lager_3.db". It is null when no connection is selected or its name is
    /// empty, and IsDatabaseDefined relies on that.
    /// </summary>
    public string LocalConnectionString
    {
      get
      {
        string name = SelectedConnection?.Name;

        return string.IsNullOrEmpty(name) ? null : Path.Combine(DeviceService.GetLocalStoragePath(), name + ".db");
      }
    }

    private string LocalSettingsPassword
    {
      get
      {
        return Preferences.Get(SettingsPasswordKey, null);
      }
      set
      {
        Preferences.Set(SettingsPasswordKey, value);
      }
    }

    public string IpAdress
    {
      get
      {
        return Preferences.Get(IpAdressKey, null);
      }
      set
      {
        Preferences.Set(IpAdressKey, value);
      }
    }

    public int Port
    {
      get
      {
        // Falls back to 2728 when no port has been saved yet.
        return Preferences.Get(PortKey, 2728);
      }
      set
      {
        Preferences.Set(PortKey, value);
      }
    }

    public string Host => $"http://{IpAdress}:{Port}";

    private readonly IDeviceService _deviceService;

    private DataConnection _selectedConnection;

    public DataConnection SelectedConnection
    {
      get
      {
        // Once a connection is cached, Preferences are no longer read or decrypted until the
        // setter replaces it.
        if (_selectedConnection != null)
          return _selectedConnection;
        var encrypted = Preferences.Get(SelectedDataConnectionKey, "");
        if (string.IsNullOrEmpty(encrypted))
          return null;
        // A value that fails to decrypt or deserialize yields null without being cached or
        // cleared, so the next read tries again.
        try
        {
          string decrypted = TrippleDESCSP.DecryptText(encrypted);
          _selectedConnection = JsonConvert.DeserializeObject<DataConnection>(decrypted);
          return _selectedConnection;
        }
        catch
        {
          return null;
        }
      }
      set
      {
        _selectedConnection = value;
        // Null is persisted as an empty string, which the getter treats as no selection.
        if (value == null)
        {
          Preferences.Set(SelectedDataConnectionKey, "");
        }
        else
        {
          // Mutates the passed object: its Path is set to this device's storage folder before it
          // is serialized and stored.
          value.Path = DeviceService.GetLocalStoragePath();
          var json = JsonConvert.SerializeObject(value);
          Preferences.Set(SelectedDataConnectionKey, TrippleDESCSP.EncryptText(json));
        }
        // Every change, including clearing, drops UserDefinedFieldsProvider's cache.
        UserDefinedFieldsProvider.ResetCache();
      }
    }

    public string LastUser
    {
      get
      {
        return Preferences.Get(LastUserKey, "");
      }
      set
      {
        Preferences.Set(LastUserKey, value);
      }
    }

    public string LastArbeitsplatz
    {
      get
      {
        return Preferences.Get(LastArbeitsplatzKey, "");
      }
      set
      {
        Preferences.Set(LastArbeitsplatzKey, value);
      }
    }

    public string LastLanguage
    {
      get
      {
        return Preferences.Get(LastLanguageKey, "");
      }
      set
      {
        Preferences.Set(LastLanguageKey, value);
      }
    }

    public List<DictionaryItem> Dictionaries { get; set; } = new List<DictionaryItem>();

    public string AppName => "mde";

    public string AppVersion => AppInfo.Version.ToString();

    public IDeviceService DeviceService => _deviceService;

    public MdeUserItem MdeUser { get; set; }

    public bool Trace
    {
      get
      {
        return Preferences.Get(TraceKey, false);
      }
      set
      {
        Preferences.Set(TraceKey, value);
      }
    }

    public bool Online
    {
      get
      {
        return Preferences.Get(OnlineKey, true);
      }
      set
      {
        Preferences.Set(OnlineKey, value);
      }
    }

    public bool LoginAutoSync
    {
      get
      {
        return Preferences.Get(LoginAutoSyncKey, true);
      }
      set
      {
        Preferences.Set(LoginAutoSyncKey, value);
      }
    }

    public bool UseSoftwareKeyboard
    {
      get
      {
        return Preferences.Get(UseSoftwareKeyboardKey, false);
      }
      set
      {
        Preferences.Set(UseSoftwareKeyboardKey, value);
      }
    }



    public bool IsHostDefined()
    {
      // Checks only that Host parses as an absolute URI; no request is made, so a reachable server
      // is not implied.
      return Uri.IsWellFormedUriString(Host, UriKind.Absolute);
    }

    public bool IsDatabaseDefined()
    {
      // True only when a connection with a non-empty name is selected and its SQLite database file
      // already exists on disk.
      return LocalConnectionString != null && File.Exists(SelectedConnection.GetDatabaseFullFilePath(DatabaseEngine.SQLite));
    }

    public IDbConnection LocalConnection => SelectedConnection.GetDbConnection(DatabaseEngine.SQLite);

    /// <summary>
    /// 0 when no connection is selected.
    /// </summary>
    public short Mandant => (short)(SelectedConnection?.ManId ?? 0);

    /// <summary>
    /// Uses the user's Geschaeftsjahr when it is set and non-zero. Otherwise it asks
    /// MandantenPeriodenData on the local database for the current date and Mandant.
    /// </summary>
    public short ManJahr => MdeUser == null || MdeUser.Geschaeftsjahr == null || MdeUser.Geschaeftsjahr == 0 ? MandantenPeriodenData.GetManJahr(LocalConnection, null, Mandant, DateTime.Now) : (short)MdeUser.Geschaeftsjahr;

    bool _settingsLocked = false;
    public bool SettingsLocked => _settingsLocked;
    public bool SettingsPasswordDefined => !string.IsNullOrWhiteSpace(_mdeGlobalConfig?.Value);


    public SettingsService()
    {

    }

    /// <summary>
    /// Clears any stored connection when no usable host is configured, so connection-dependent
    /// properties start from a null selection.
    /// </summary>
    public SettingsService(IDeviceService deviceService) : this()
    {
      _deviceService = deviceService;

      if (!IsHostDefined())
        SelectedConnection = null;
    }

    /// <summary>
    /// Scans local storage for *.db files ending in an underscore plus a short number. "Lager_3.db"
    /// gives Name "Lager_3", ManId 3, and "a_b_12.db" gives ManId 12 because the last underscore
    /// wins. "main.db", "Lager_x.db" and "Lager_70000.db" (too large for short) are skipped.
    /// </summary>
    public List<DataConnection> GetLocalConnections()
    {
      List<DataConnection> connections = new List<DataConnection>();
      string localPath = DeviceService.GetLocalStoragePath();
      string[] dbFiles = Directory.GetFiles(localPath, "*.db");
      foreach (var dbFile in dbFiles)
      {
        string fileName = Path.GetFileNameWithoutExtension(dbFile);
        if (!fileName.Contains("_"))
        {
          continue;
        }
        var lastIndex = fileName.LastIndexOf('_');

        if (!short.TryParse(fileName.Substring(lastIndex + 1), out short manId))
        {
          continue;
        }
        connections.Add(new DataConnection { Name = fileName, ManId = manId });
      }
      return connections;
    }

    /// <summary>
    /// Defaults to "de-DE" when no language is given and stores the choice before anything can
    /// fail, so an invalid culture name is still remembered. Any exception is caught, and the
    /// callback then does not run.
    /// </summary>
    public void SetCultutreInfo(string language, IHttpRequestProvider httpRequestProvider, Action callBack)
    {
      if (string.IsNullOrWhiteSpace(language))
        language = "de-DE";
      LastLanguage = language;
      try
      {
        CultureInfo cultureInfo = new CultureInfo(language);

        // Removes group separators for numbers and currency. Both decimal separators come from the
        // UI culture active before the switch, not from the new language.
        var nfi = new NumberFormatInfo
        {
          CurrencyGroupSeparator = "",
          NumberGroupSeparator = "",
          NumberDecimalSeparator = CultureInfo.CurrentUICulture.NumberFormat.CurrencyDecimalSeparator,
          CurrencyDecimalSeparator = CultureInfo.CurrentUICulture.NumberFormat.CurrencyDecimalSeparator
        };

        cultureInfo.NumberFormat = nfi;
        // CurrentCulture is only patched when writable, since assigning NumberFormat on a
        // read-only culture throws.
        if (!CultureInfo.CurrentCulture.IsReadOnly)
          CultureInfo.CurrentCulture.NumberFormat = nfi;

        // The UI culture becomes a copy of the thread culture, not of the chosen language.
        CultureInfo.CurrentUICulture = CultureInfo.CurrentCulture.Clone() as CultureInfo;


        LocalizationResourceManager.Current.CurrentCulture = cultureInfo;
        httpRequestProvider.SetCulture(LocalizationResourceManager.Current.CurrentCulture);

        callBack?.Invoke();
      }
      catch (Exception ex)
      {
        Exception e = ex;
      }
    }

    /// <summary>
    /// Reloads the password first so the comparison uses the latest value. Null counts as an empty
    /// password, and a mismatch throws with the login error text and leaves the lock unchanged.
    /// </summary>
    public async Task UnlockSettings(string password)
    {
      await InitLockSettings();
      if (password == null) password = "";
      if (password != _mdeGlobalConfig.Value)
        throw new Exception(Resources.AppResources.ErrorUserLogin);
      _settingsLocked = false;
    }

    /// <summary>
    /// An empty password disables the lock at once. The in-memory record changes before the server
    /// save, and the local Preferences copy is only updated after that save succeeds.
    /// </summary>
    public async Task ChangePassword(string password)
    {
      _settingsLocked = !string.IsNullOrEmpty(password);
      if (_mdeGlobalConfig == null)
        _mdeGlobalConfig = new();
      _mdeGlobalConfig.Value = password;
      await SaveGlobalConfig();
      LocalSettingsPassword = password;
    }

    /// <summary>
    /// Needs _mdeGlobalConfig to be set by InitLockSettings or ChangePassword first. Without a
    /// password the settings stay unlocked.
    /// </summary>
    public void LockSettings()
    {
      if (string.IsNullOrEmpty(_mdeGlobalConfig.Value))
        return;
      _settingsLocked = true;
    }

    /// <summary>
    /// Without a valid host it returns before touching any state. A fetched record with a password
    /// locks the settings, and a missing record is replaced by an empty one.
    /// </summary>
    public async Task InitLockSettings()
    {
      if (!IsHostDefined())
        return;
      try
      {
        _mdeGlobalConfig = await new GlobalConfigService(null).GetAsync();
        if (_mdeGlobalConfig == null)
          _mdeGlobalConfig = new();
        _settingsLocked = !string.IsNullOrEmpty(_mdeGlobalConfig.Value);
      }
      catch (Exception ex)
      {
        // On any server failure, falls back to the password last mirrored into Preferences.
        _mdeGlobalConfig = new()
        {
          Value = LocalSettingsPassword
        };
      }
      finally
      {
        // Runs on both paths. It mirrors the current password locally for the next offline start
        // and locks whenever a password exists, which also covers the fallback branch.
        LocalSettingsPassword = _mdeGlobalConfig?.Value;
        LockSettings();
      }
    }

    public async Task SaveGlobalConfig()
    {
      // Encrypt and Decrypt work on the shared record in place. Decrypt in finally keeps the plain
      // password for UnlockSettings comparisons even when saving fails.
      _mdeGlobalConfig.Encrypt();
      try
      {
        await new GlobalConfigService(null).SaveAsync(_mdeGlobalConfig);
      }
      finally
      {
        _mdeGlobalConfig.Decrypt();
      }
    }

    /// <summary>
    /// Matches Ausdruck case-insensitively through ToLower, e.g. "lager" matches "Lager", and
    /// returns the first language item's Uebersetzung. Blank, unmatched or untranslated values come
    /// back unchanged.
    /// </summary>
    public string GetTranslation(string value)
    {
      if (string.IsNullOrWhiteSpace(value))
        return value;

      if (!Dictionaries.Any(a => a.Ausdruck.ToLower() == value.ToLower()))
        return value;

      var item = Dictionaries.FirstOrDefault(a => a.Ausdruck.ToLower() == value.ToLower());
      if (item == null)
        return value;
      return item.LanguageItems.FirstOrDefault()?.Uebersetzung ?? value;
    }
  }
}
