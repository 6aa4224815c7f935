// Stand-in: the headless platform's build of Xamarin.Essentials (what a device head brings in
// place of the package's netstandard build), with only the members the MdeNext app calls.
// Preferences persist as JSON in the app data directory; the camera hands out the pictures that
// Platform.Camera holds (as a person taking photos would), none means the person cancelled.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Xamarin.Essentials
{
    public static class Platform
    {
        static string _appData;

        /// <summary>Sets the device's storage folder (like Platform.Init on a device head).</summary>
        public static void Init(string appDataDirectory)
        {
            Directory.CreateDirectory(appDataDirectory);
            _appData = appDataDirectory;
            Preferences.Load();
        }

        internal static string AppData => _appData ?? throw new InvalidOperationException("Xamarin.Essentials.Platform.Init was not called");

        /// <summary>Picture files the camera will take next, oldest first.</summary>
        public static readonly ConcurrentQueue<string> Camera = new ConcurrentQueue<string>();

        public static string AppVersion { get; set; } = "1.0.0.0";
        public static string AppName { get; set; } = "MdeNext";
        public static string PackageName { get; set; } = "belnetor.Mde.Next";
    }

    public static class FileSystem
    {
        public static string AppDataDirectory => Platform.AppData;

        public static string CacheDirectory
        {
            get
            {
                var dir = Path.Combine(Platform.AppData, "cache");
                Directory.CreateDirectory(dir);
                return dir;
            }
        }
    }

    public static class Preferences
    {
        static readonly object _lock = new object();
        static Dictionary<string, string> _values = new Dictionary<string, string>();

        static string FilePath => Path.Combine(Platform.AppData, "preferences.json");

        internal static void Load()
        {
            lock (_lock)
                _values = File.Exists(FilePath)
                    ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(FilePath)) ?? new Dictionary<string, string>()
                    : new Dictionary<string, string>();
        }

        static T Get<T>(string key, T defaultValue)
        {
            lock (_lock)
                return _values.TryGetValue(key, out var s) && s != null ? JsonConvert.DeserializeObject<T>(s) : defaultValue;
        }

        static void Set<T>(string key, T value)
        {
            lock (_lock)
            {
                if (value == null) _values.Remove(key);
                else _values[key] = JsonConvert.SerializeObject(value);
                File.WriteAllText(FilePath, JsonConvert.SerializeObject(_values, Formatting.Indented));
            }
        }

        public static bool ContainsKey(string key) { lock (_lock) return _values.ContainsKey(key); }
        public static void Remove(string key) => Set<string>(key, null);
        public static void Clear() { lock (_lock) { _values.Clear(); File.WriteAllText(FilePath, "{}"); } }

        public static string Get(string key, string defaultValue) => Get<string>(key, defaultValue);
        public static bool Get(string key, bool defaultValue) => Get<bool>(key, defaultValue);
        public static int Get(string key, int defaultValue) => Get<int>(key, defaultValue);
        public static double Get(string key, double defaultValue) => Get<double>(key, defaultValue);
        public static float Get(string key, float defaultValue) => Get<float>(key, defaultValue);
        public static long Get(string key, long defaultValue) => Get<long>(key, defaultValue);
        public static DateTime Get(string key, DateTime defaultValue) => Get<DateTime>(key, defaultValue);

        public static void Set(string key, string value) => Set<string>(key, value);
        public static void Set(string key, bool value) => Set<bool>(key, value);
        public static void Set(string key, int value) => Set<int>(key, value);
        public static void Set(string key, double value) => Set<double>(key, value);
        public static void Set(string key, float value) => Set<float>(key, value);
        public static void Set(string key, long value) => Set<long>(key, value);
        public static void Set(string key, DateTime value) => Set<DateTime>(key, value);
    }

    public static class AppInfo
    {
        public static string Name => Platform.AppName;
        public static string PackageName => Platform.PackageName;
        public static string VersionString => Platform.AppVersion;
        public static Version Version => new Version(Platform.AppVersion);
        public static string BuildString => new Version(Platform.AppVersion).Build.ToString();
    }

    public static class VersionTracking
    {
        public static string CurrentVersion => AppInfo.VersionString;
        public static string CurrentBuild => AppInfo.BuildString;
    }

    public class MediaPickerOptions
    {
        public string Title { get; set; }
    }

    public class FileBase
    {
        public FileBase(string fullPath) { FullPath = fullPath; FileName = Path.GetFileName(fullPath); }
        public string FullPath { get; }
        public string FileName { get; set; }
        public string ContentType { get; set; }
        public Task<Stream> OpenReadAsync() => Task.FromResult<Stream>(File.OpenRead(FullPath));
    }

    public class ReadOnlyFile : FileBase
    {
        public ReadOnlyFile(string fullPath) : base(fullPath) { }
    }

    public class FileResult : FileBase
    {
        public FileResult(string fullPath) : base(fullPath) { }
    }

    public static class MediaPicker
    {
        public static bool IsCaptureSupported => true;

        public static Task<FileResult> CapturePhotoAsync(MediaPickerOptions options = null) =>
            Task.FromResult(Platform.Camera.TryDequeue(out var path) ? new FileResult(path) : null);
    }
}
