// Stand-in: the headless platform's build of Xamarin.Essentials (what a device head brings in
// place of the package's netstandard build), with only the members the MdeNext app calls.
// Preferences persist as a text file in the app data directory; the camera hands out the pictures that
// Platform.Camera holds (as a person taking photos would), none means the person cancelled.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Globalization;
using System.Linq;

[assembly: System.Reflection.AssemblyVersion("1.0.0.0")]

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

        /// <summary>
        /// Here this is a cache subfolder of the app data directory, created on each read; the
        /// library returns the platform's own cache location.
        /// </summary>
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

        static string FilePath => Path.Combine(Platform.AppData, "preferences.txt");

        // One line per key: key TAB value (invariant text; tabs and line breaks escaped).
        internal static void Load()
        {
            lock (_lock)
            {
                _values = new Dictionary<string, string>();
                if (!File.Exists(FilePath)) return;
                foreach (var line in File.ReadAllLines(FilePath))
                {
                    var i = line.IndexOf('\t');
                    if (i > 0) _values[Unescape(line.Substring(0, i))] = Unescape(line.Substring(i + 1));
                }
            }
        }

        static void Save() =>
            File.WriteAllLines(FilePath, _values.Select(kv => Escape(kv.Key) + "\t" + Escape(kv.Value)));

        static string Escape(string s) => s.Replace("\\", "\\\\").Replace("\t", "\\t").Replace("\n", "\\n").Replace("\r", "\\r");
        static string Unescape(string s) => s.Replace("\\r", "\r").Replace("\\n", "\n").Replace("\\t", "\t").Replace("\\\\", "\\");

        static T Get<T>(string key, T defaultValue, Func<string, T> parse)
        {
            lock (_lock)
                return _values.TryGetValue(key, out var s) ? parse(s) : defaultValue;
        }

        static void Store(string key, string value)
        {
            lock (_lock)
            {
                if (value == null) _values.Remove(key);
                else _values[key] = value;
                Save();
            }
        }

        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public static bool ContainsKey(string key) { lock (_lock) return _values.ContainsKey(key); }
        public static void Remove(string key) => Store(key, null);
        public static void Clear() { lock (_lock) { _values.Clear(); Save(); } }

        public static string Get(string key, string defaultValue) => Get(key, defaultValue, s => s);
        public static bool Get(string key, bool defaultValue) => Get(key, defaultValue, bool.Parse);
        public static int Get(string key, int defaultValue) => Get(key, defaultValue, s => int.Parse(s, Inv));
        public static double Get(string key, double defaultValue) => Get(key, defaultValue, s => double.Parse(s, Inv));
        public static float Get(string key, float defaultValue) => Get(key, defaultValue, s => float.Parse(s, Inv));
        public static long Get(string key, long defaultValue) => Get(key, defaultValue, s => long.Parse(s, Inv));
        public static DateTime Get(string key, DateTime defaultValue) => Get(key, defaultValue, s => DateTime.FromBinary(long.Parse(s, Inv)));

        public static void Set(string key, string value) => Store(key, value);
        public static void Set(string key, bool value) => Store(key, value.ToString());
        public static void Set(string key, int value) => Store(key, value.ToString(Inv));
        public static void Set(string key, double value) => Store(key, value.ToString("R", Inv));
        public static void Set(string key, float value) => Store(key, value.ToString("R", Inv));
        public static void Set(string key, long value) => Store(key, value.ToString(Inv));
        public static void Set(string key, DateTime value) => Store(key, value.ToBinary().ToString(Inv));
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
        /// <summary>
        /// Fixed to true here, while the library reports whether the device can take photos.
        /// </summary>
        public static bool IsCaptureSupported => true;

        public static Task<FileResult> CapturePhotoAsync(MediaPickerOptions options = null) =>
            Task.FromResult(Platform.Camera.TryDequeue(out var path) ? new FileResult(path) : null);
    }
}
