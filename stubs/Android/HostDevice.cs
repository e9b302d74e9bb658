// Stand-ins for the device services that Microsoft.Maui.Essentials lacks on plain net10.0 and that
// Android gives a phone: the UI thread's dispatcher, the preferences store (a JSON file in the
// folder that ANDROID_HOST_DATA_DIR names, so that a second start sees what the first saved),
// the device's description, its network connection and the named font sizes that Android's MAUI
// layer registers. MauiApplication installs them.
using System.Net.NetworkInformation;
using System.Reflection;
using System.Text.Json;
using Microsoft.Maui.Dispatching;
using Microsoft.Maui.Networking;

namespace Microsoft.Maui
{
    /// <summary>Runs dispatched work at once on the calling thread; timers tick on the thread pool.</summary>
    sealed class HostDispatcher : IDispatcher, IDispatcherProvider
    {
        public IDispatcher? GetForCurrentThread() => this;

        /// <summary>
        /// Always false, even on another thread, and Dispatch runs the action before it returns;
        /// MAUI's Android dispatcher gives true off the main looper's thread and only queues the
        /// action there.
        /// </summary>
        public bool IsDispatchRequired => false;

        public bool Dispatch(Action action) { action(); return true; }

        public bool DispatchDelayed(TimeSpan delay, Action action)
        {
            // The action runs as a continuation of Task.Delay, on the thread pool under the
            // default scheduler, and not back on the main looper as on Android; true is returned
            // before it has run.
            Task.Delay(delay).ContinueWith(_ => action());
            return true;
        }

        public IDispatcherTimer CreateTimer() => new Timer();

        sealed class Timer : IDispatcherTimer
        {
            System.Threading.Timer? timer;

            public TimeSpan Interval { get; set; }
            public bool IsRepeating { get; set; } = true;
            public bool IsRunning => timer != null;
            public event EventHandler? Tick;

            public void Start()
            {
                Stop();
                timer = new System.Threading.Timer(_ =>
                {
                    if (!IsRepeating) Stop();
                    Tick?.Invoke(this, EventArgs.Empty);
                }, null, Interval, IsRepeating ? Interval : Timeout.InfiniteTimeSpan);
            }

            public void Stop()
            {
                timer?.Dispose();
                timer = null;
            }
        }
    }

    sealed class HostPreferences : IPreferences
    {
        readonly string file;
        readonly Dictionary<string, string> values;

        public HostPreferences()
        {
            string folder = Environment.GetEnvironmentVariable("ANDROID_HOST_DATA_DIR")
                ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AndroidHost");
            Directory.CreateDirectory(folder);
            file = Path.Combine(folder, "preferences.json");
            values = File.Exists(file) ? JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(file)) ?? new() : new();
        }

        static string Name(string key, string? sharedName) => sharedName == null ? key : $"{sharedName}/{key}";

        void Save() => File.WriteAllText(file, JsonSerializer.Serialize(values));

        public bool ContainsKey(string key, string? sharedName = null)
        {
            lock (values) return values.ContainsKey(Name(key, sharedName));
        }

        public void Remove(string key, string? sharedName = null)
        {
            lock (values) { values.Remove(Name(key, sharedName)); Save(); }
        }

        public void Clear(string? sharedName = null)
        {
            lock (values)
            {
                foreach (var key in values.Keys.Where(k => sharedName == null ? !k.Contains('/') : k.StartsWith(sharedName + "/")).ToList())
                    values.Remove(key);
                Save();
            }
        }

        /// <summary>A null value removes the key, as Android's preferences do.</summary>
        public void Set<T>(string key, T value, string? sharedName = null)
        {
            lock (values)
            {
                if (value is null)
                    values.Remove(Name(key, sharedName));
                else
                    values[Name(key, sharedName)] = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)!;
                Save();
            }
        }

        public T Get<T>(string key, T defaultValue, string? sharedName = null)
        {
            lock (values)
            {
                if (!values.TryGetValue(Name(key, sharedName), out var text))
                    return defaultValue;
                return (T)Convert.ChangeType(text, typeof(T), System.Globalization.CultureInfo.InvariantCulture);
            }
        }
    }

    sealed class HostDeviceInfo : IDeviceInfo
    {
        /// <summary>
        /// Model and Manufacturer are fixed strings and Version is the host machine's OS version,
        /// where Essentials on Android reads the phone's build properties; idiom and device type
        /// are fixed as well, not detected.
        /// </summary>
        public string Model => "AndroidHost";
        public string Manufacturer => "AndroidHost";
        public string Name => Environment.MachineName;
        public string VersionString => Version.ToString();
        public Version Version => Environment.OSVersion.Version;
        public DevicePlatform Platform => DevicePlatform.Android;
        public DeviceIdiom Idiom => DeviceIdiom.Phone;
        public DeviceType DeviceType => DeviceType.Virtual;
    }

    /// <summary>WiFi while the machine has a network interface up other than loopback, else none.</summary>
    sealed class HostConnectivity : IConnectivity
    {
        static bool Connected => NetworkInterface.GetAllNetworkInterfaces()
            .Any(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback);

        public IEnumerable<ConnectionProfile> ConnectionProfiles => Connected ? new[] { ConnectionProfile.WiFi } : Array.Empty<ConnectionProfile>();

        public NetworkAccess NetworkAccess => Connected ? NetworkAccess.Internet : NetworkAccess.None;

        /// <summary>
        /// Handlers are dropped, so this event is never raised here, unlike Essentials on Android,
        /// which raises it when the connection changes.
        /// </summary>
        public event EventHandler<ConnectivityChangedEventArgs>? ConnectivityChanged { add { } remove { } }
    }

#pragma warning disable CS0612 // the interface is obsolete, and XAML's named font sizes still ask for it
    /// <summary>Android's named text sizes, in sp.</summary>
    sealed class HostFontNamedSizeService : Microsoft.Maui.Controls.Internals.IFontNamedSizeService
    {
        public double GetNamedSize(Microsoft.Maui.Controls.NamedSize size, Type targetElementType, bool useOldSizes) => size switch
        {
            Microsoft.Maui.Controls.NamedSize.Micro => 10,
            Microsoft.Maui.Controls.NamedSize.Medium => 17,
            Microsoft.Maui.Controls.NamedSize.Large => 22,
            Microsoft.Maui.Controls.NamedSize.Body or Microsoft.Maui.Controls.NamedSize.Subtitle => 16,
            Microsoft.Maui.Controls.NamedSize.Caption => 12,
            Microsoft.Maui.Controls.NamedSize.Title => 24,
            Microsoft.Maui.Controls.NamedSize.Header => 96,
            _ => 14,
        };
    }

    static class HostDevice
    {
        /// <summary>Hands the stand-ins to the Essentials classes through their internal setters.</summary>
        public static void Install()
        {
            DispatcherProvider.SetCurrent(new HostDispatcher());
            SetInternal(typeof(Preferences), "SetDefault", new HostPreferences());
            SetInternal(typeof(DeviceInfo), "SetCurrent", new HostDeviceInfo());
            SetInternal(typeof(Connectivity), "SetCurrent", new HostConnectivity());
            Microsoft.Maui.Controls.DependencyService.RegisterSingleton<Microsoft.Maui.Controls.Internals.IFontNamedSizeService>(new HostFontNamedSizeService());
        }

        static void SetInternal(Type type, string setter, object implementation) =>
            type.GetMethod(setter, BindingFlags.Static | BindingFlags.NonPublic)!.Invoke(null, new[] { implementation });
    }
#pragma warning restore CS0612
}
