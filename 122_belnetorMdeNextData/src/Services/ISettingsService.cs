/*
 * Contracts for device data and app settings. ISettingsService exposes the chosen connection,
 * user, language, the local database and the settings lock, and reaches device paths, ids and the
 * idle timer through its DeviceService.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Data.Services
{
    public interface IDeviceService
    {
        string GetLocalStoragePath();
        string GetExternalSoragePath();
        string MachineId();
        string IpAdress();
        string DeviceName();
        void SwitchIdleTimer(bool on);
    }

    public interface ISettingsService
    {
        string Host { get; }
        DataConnection SelectedConnection { get; set; }
        string LocalConnectionString { get;  }
        MdeUserItem MdeUser { get; set; }
        List<DictionaryItem> Dictionaries { get; set; }
        string LastUser { get; set; }
        string LastArbeitsplatz { get; set; }
        string LastLanguage { get; set; }

        string AppName { get; }
        string AppVersion { get; }

        IDeviceService DeviceService { get; }

        bool IsHostDefined();
        bool IsDatabaseDefined();

        bool Trace { get; set;  }
        bool Online { get; set; }

        bool LoginAutoSync { get; set; }

        System.Data.IDbConnection LocalConnection { get; }

        short Mandant { get; }

        List<DataConnection> GetLocalConnections();

        bool UseSoftwareKeyboard { get; set; }

        string IpAdress { get; set; }

        int Port { get; set; }

        short ManJahr { get; }

        /// <summary>
        /// Besides the language, it takes an HTTP request provider and a callback to invoke.
        /// </summary>
        void SetCultutreInfo(string language, IHttpRequestProvider httpRequestProvider, Action callBack);

        /// <summary>
        /// SettingsLocked and SettingsPasswordDefined report state, and UnlockSettings,
        /// ChangePassword, LockSettings and InitLockSettings change it, the task-returning ones
        /// asynchronously.
        /// </summary>
        bool SettingsLocked { get; }
        bool SettingsPasswordDefined { get; }
        Task UnlockSettings(string password);
        Task ChangePassword(string password);
        void LockSettings();
        Task InitLockSettings();

        string GetTranslation(string value);

    }
}
