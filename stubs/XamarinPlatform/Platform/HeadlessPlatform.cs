// Stand-in for the MdeNext device heads (Android MainActivity / UWP App): a headless
// Xamarin.Forms platform. Init does what a head does before `new App()`: sets the platform
// services, the device's storage folder, and registers the platform services the app resolves
// through DependencyService (IDeviceService, IMediaHelper, IUpdateService) and the NFC reader.
// "Main thread" work runs at once on the calling thread; timers run on the thread pool.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Plugin.NFC;
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace belnetor.Mde.Next.Headless
{
    public static class HeadlessPlatform
    {
        static bool _initialized;

        public static DeviceService DeviceService { get; private set; }
        public static NfcReader NfcReader { get; private set; }
        public static MediaHelper MediaHelper { get; private set; }
        public static UpdateService UpdateService { get; private set; }

        /// <summary>Prepares the platform; storagePath is the device's local storage (app data).</summary>
        public static void Init(string storagePath, string machineId = "HEADLESS-01")
        {
            Directory.CreateDirectory(storagePath);
            Xamarin.Essentials.Platform.Init(storagePath);
            DeviceService = new DeviceService(storagePath, machineId);
            NfcReader = new NfcReader();
            MediaHelper = new MediaHelper();
            UpdateService = new UpdateService(storagePath);
            CrossNFC.Init(NfcReader);
            if (_initialized) return;
            _initialized = true;
            Device.PlatformServices = new PlatformServices();
            Device.Info = new HeadlessDeviceInfo();
            Device.SetIdiom(TargetIdiom.Phone);
            DependencyService.Register<ISystemResourcesProvider, SystemResourcesProvider>();
            DependencyService.RegisterSingleton<Data.Services.IDeviceService>(new DeviceServiceProxy());
            DependencyService.RegisterSingleton<Data.Services.IMediaHelper>(new MediaHelperProxy());
            DependencyService.RegisterSingleton<Services.IUpdateService>(new UpdateServiceProxy());
        }

        /// <summary>
        /// What a head's LoadApplication does: makes the app current, starts it, and shows its pages as a
        /// renderer would — a page pushed on a NavigationPage appears and the one below disappears, a
        /// popped page disappears and the one below appears again (pages await this to hand on results).
        /// </summary>
        public static void LoadApplication(Application app)
        {
            Application.Current = app;
            // a renderer enables the page it shows: only then does the page hand on its alerts (DisplayAlert)
            if (app.MainPage != null) app.MainPage.IsPlatformEnabled = true;
            app.DescendantAdded += (s, e) => { if (e.Element is NavigationPage nav) Show(nav); };
            if (app.MainPage is FlyoutPage flyout && flyout.Detail is NavigationPage detail) Show(detail);
            else if (app.MainPage is NavigationPage main) Show(main);
            app.SendStart();
        }

        static void Show(NavigationPage nav)
        {
            nav.Pushed += (s, e) =>
            {
                var stack = nav.Navigation.NavigationStack;
                if (stack.Count > 1) stack[stack.Count - 2].SendDisappearing();
                e.Page.SendAppearing();
            };
            nav.Popped += (s, e) => { e.Page.SendDisappearing(); nav.CurrentPage?.SendAppearing(); };
            nav.PoppedToRoot += (s, e) =>
            {
                foreach (var page in ((PoppedToRootEventArgs)e).PoppedPages) page.SendDisappearing();
                nav.CurrentPage?.SendAppearing();
            };
            nav.CurrentPage?.SendAppearing();
        }

        // DependencyService keeps its first registration; these hand on to the current Init's services.
        sealed class DeviceServiceProxy : Data.Services.IDeviceService
        {
            public string GetLocalStoragePath() => DeviceService.GetLocalStoragePath();
            public string GetExternalSoragePath() => DeviceService.GetExternalSoragePath();
            public string MachineId() => DeviceService.MachineId();
            public string IpAdress() => DeviceService.IpAdress();
            public string DeviceName() => DeviceService.DeviceName();
            public void SwitchIdleTimer(bool on) => DeviceService.SwitchIdleTimer(on);
        }

        sealed class MediaHelperProxy : Data.Services.IMediaHelper
        {
            public Task<Tuple<int, int>> GetOriginalDimensionsAsync(string fileFullPath) => MediaHelper.GetOriginalDimensionsAsync(fileFullPath);
            public void PlaySystemSound() => MediaHelper.PlaySystemSound();
            public byte[] ReadFully(Stream input) => MediaHelper.ReadFully(input);
            public Task<byte[]> ResizeImage(byte[] imageData, double width, double height) => MediaHelper.ResizeImage(imageData, width, height);
        }

        sealed class UpdateServiceProxy : Services.IUpdateService
        {
            public Task DownloadNewVersion(string appFileUrl) => UpdateService.DownloadNewVersion(appFileUrl);
            public Task Update(string path) => UpdateService.Update(path);
            public string GetCurrentlyInstalledVersion() => UpdateService.GetCurrentlyInstalledVersion();
        }
    }

    /// <summary>The hand-held's identity and storage.</summary>
    public class DeviceService : Data.Services.IDeviceService
    {
        readonly string _storage;
        readonly string _machineId;

        public DeviceService(string storage, string machineId)
        {
            _storage = storage;
            _machineId = machineId;
        }

        public bool IdleTimerOn { get; private set; } = true;
        public string GetLocalStoragePath() => _storage;
        public string GetExternalSoragePath() => Directory.CreateDirectory(Path.Combine(_storage, "external")).FullName;
        public string MachineId() => _machineId;
        public string IpAdress() => Resources.TcpIpHelper.GetIpAdress();
        public string DeviceName() => Environment.MachineName;
        public void SwitchIdleTimer(bool on) => IdleTimerOn = on;
    }

    /// <summary>Pictures and sounds: the beep is counted, pictures are read from their PNG/JPEG header.</summary>
    public class MediaHelper : Data.Services.IMediaHelper
    {
        public int SoundsPlayed { get; private set; }

        public void PlaySystemSound() => SoundsPlayed++;

        public Task<Tuple<int, int>> GetOriginalDimensionsAsync(string fileFullPath) =>
            Task.FromResult(Dimensions(File.ReadAllBytes(fileFullPath)));

        public byte[] ReadFully(Stream input)
        {
            using (var ms = new MemoryStream())
            {
                input.CopyTo(ms);
                return ms.ToArray();
            }
        }

        /// <summary>No image codec here: the picture is kept as it is.</summary>
        public Task<byte[]> ResizeImage(byte[] imageData, double width, double height) => Task.FromResult(imageData);

        static Tuple<int, int> Dimensions(byte[] b)
        {
            if (b.Length > 24 && b[0] == 0x89 && b[1] == (byte)'P')
                return Tuple.Create(Be(b, 16), Be(b, 20));
            for (int i = 2; i + 9 < b.Length;)
            {
                if (b[i] != 0xFF) break;
                int marker = b[i + 1], len = (b[i + 2] << 8) | b[i + 3];
                if (marker >= 0xC0 && marker <= 0xC3)
                    return Tuple.Create((b[i + 7] << 8) | b[i + 8], (b[i + 5] << 8) | b[i + 6]);
                i += 2 + len;
            }
            return Tuple.Create(0, 0);
        }

        static int Be(byte[] b, int o) => (b[o] << 24) | (b[o + 1] << 16) | (b[o + 2] << 8) | b[o + 3];
    }

    /// <summary>The installer: a downloaded package is stored under updates/ and counts as installed.</summary>
    public class UpdateService : Services.IUpdateService
    {
        readonly string _folder;

        public UpdateService(string storage) { _folder = Path.Combine(storage, "updates"); }

        public string InstalledVersion { get; set; } = Xamarin.Essentials.AppInfo.VersionString;

        public async Task DownloadNewVersion(string appFileUrl)
        {
            Directory.CreateDirectory(_folder);
            using (var client = new HttpClient())
            {
                var bytes = await client.GetByteArrayAsync(appFileUrl);
                var path = Path.Combine(_folder, "update.package");
                File.WriteAllBytes(path, bytes);
                await Update(path);
            }
        }

        public Task Update(string path)
        {
            if (!File.Exists(path)) throw new FileNotFoundException(path);
            Directory.CreateDirectory(_folder);
            File.Copy(path, Path.Combine(_folder, "installed.package"), true);
            return Task.CompletedTask;
        }

        public string GetCurrentlyInstalledVersion() => InstalledVersion;
    }

    sealed class PlatformServices : IPlatformServices
    {
        /// <summary>
        /// Always false, so Xamarin.Forms never marshals work to a UI thread here, unlike Android,
        /// where it is true on any thread other than the main looper's.
        /// </summary>
        public bool IsInvokeRequired => false;
        public string RuntimePlatform => Device.Android;
        public OSAppTheme RequestedTheme => OSAppTheme.Light;

        /// <summary>
        /// Android posts the action to the main looper to run later, but here it has finished
        /// before BeginInvokeOnMainThread returns, so code after the call already sees its effects.
        /// </summary>
        public void BeginInvokeOnMainThread(Action action) => action();
        public Ticker CreateTicker() => new HeadlessTicker();
        /// <summary>The app's assemblies, as a device head has them all loaded: the loaded ones and what they reference.</summary>
        public Assembly[] GetAssemblies()
        {
            var seen = new Dictionary<string, Assembly>();
            var todo = new Stack<Assembly>(AppDomain.CurrentDomain.GetAssemblies());
            while (todo.Count > 0)
            {
                var a = todo.Pop();
                if (a.IsDynamic || seen.ContainsKey(a.FullName)) continue;
                seen[a.FullName] = a;
                foreach (var r in a.GetReferencedAssemblies())
                {
                    if (seen.ContainsKey(r.FullName)) continue;
                    try { todo.Push(Assembly.Load(r)); } catch (Exception) { }
                }
            }
            return seen.Values.ToArray();
        }
        public string GetHash(string input) => GetMD5Hash(input);

        public string GetMD5Hash(string input)
        {
            using (var md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(input)).Select(b => b.ToString("X2")));
        }

        public Color GetNamedColor(string name) => Color.Default;

        /// <summary>
        /// These are fixed numbers that ignore targetElementType and useOldSizes, which the Android
        /// platform takes into account when it picks a size.
        /// </summary>
        public double GetNamedSize(NamedSize size, Type targetElementType, bool useOldSizes)
        {
            switch (size)
            {
                case NamedSize.Micro: return 10;
                case NamedSize.Small: return 12;
                case NamedSize.Large: return 22;
                case NamedSize.Body: return 16;
                case NamedSize.Title: return 24;
                case NamedSize.Header: return 96;
                default: return 14;
            }
        }

        /// <summary>
        /// Every view measures 0 by 0 here, whereas a real renderer measures its native control, so
        /// layouts that size to their content get no size from their children.
        /// </summary>
        public SizeRequest GetNativeSize(VisualElement view, double widthConstraint, double heightConstraint) => new SizeRequest(new Size(0, 0));
        public async Task<Stream> GetStreamAsync(Uri uri, CancellationToken cancellationToken)
        {
            using (var client = new HttpClient())
                return new MemoryStream(await client.GetByteArrayAsync(uri));
        }

        /// <summary>
        /// This throws, where Android hands back the application's isolated store.
        /// </summary>
        public IIsolatedStorageFile GetUserStoreForApplication() => throw new NotSupportedException("no isolated storage on the headless platform");
        /// <summary>
        /// This does nothing, so no browser or other app opens for the URI, unlike Android, which
        /// starts an activity for it.
        /// </summary>
        public void OpenUriAction(Uri uri) { }
        /// <summary>
        /// This does nothing and the process keeps running, while Android finishes the app.
        /// </summary>
        public void QuitApplication() { }

        public void StartTimer(TimeSpan interval, Func<bool> callback)
        {
            Timer timer = null;
            timer = new Timer(_ =>
            {
                if (!callback()) timer.Dispose();
            }, null, interval, interval);
        }
    }

    sealed class HeadlessTicker : Ticker
    {
        Timer _timer;
        protected override void EnableTimer() => _timer = new Timer(_ => SendSignals(), null, 16, 16);
        protected override void DisableTimer() => _timer?.Dispose();
    }

    sealed class HeadlessDeviceInfo : DeviceInfo
    {
        /// <summary>
        /// The size is fixed at 720 by 1280 pixels with a scaling factor of 2, whatever machine
        /// runs the code, where a device reports its own screen.
        /// </summary>
        public override Size PixelScreenSize => new Size(720, 1280);
        public override Size ScaledScreenSize => new Size(360, 640);
        public override double ScalingFactor => 2;
    }

    sealed class SystemResourcesProvider : ISystemResourcesProvider
    {
        public IResourceDictionary GetSystemResources()
        {
            var d = new ResourceDictionary();
            foreach (var key in new[] { Device.Styles.BodyStyleKey, Device.Styles.TitleStyleKey, Device.Styles.SubtitleStyleKey, Device.Styles.CaptionStyleKey, Device.Styles.ListItemTextStyleKey, Device.Styles.ListItemDetailTextStyleKey })
                d[key] = new Style(typeof(Label));
            return d;
        }
    }
}
