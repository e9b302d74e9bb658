/*
 * StartAsync either starts a fresh inspection server or takes over a previous harness's server and
 * copies its preference files, then launches the app and waits for LoginPage. One static recorder,
 * installed once per process, splits all console output into lines, and tests read it through
 * Lines and Printed. WaitFor polls a condition every 20 ms until a deadline, and the page helpers
 * build on it. Test parallelization is turned off for the assembly: the app's statics, the
 * console, Activity.Foreground and Application.Current are shared by every test.
 */
using System.Net;
using System.Net.Sockets;
using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Views;
using EqCheckLib;
using Microsoft.AspNetCore.Builder;
using JalneVia.Views;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace JalneVia.Tests;

/// <summary>
/// Brings the app up as the host does (MainApplication, then MainActivity through an Intent) with
/// its own preferences folder, beside an in-process server stand-in on a free port of 127.0.0.1;
/// records the toasts and notifications it writes and the pages it shows.
/// </summary>
public sealed class AppHarness : IAsyncDisposable
{
    /// <summary>
    /// The recorder wraps the original Console.Out and the static constructor installs it, so
    /// output is recorded and still reaches the real console.
    /// </summary>
    static readonly LineRecorder output = new(Console.Out);

    static AppHarness() => Console.SetOut(output);

    /// <summary>
    /// Each harness gets a new, empty temporary folder, which Launch passes to the app through
    /// ANDROID_HOST_DATA_DIR.
    /// </summary>
    public string DataDir { get; } = Directory.CreateTempSubdirectory("jalnevia-").FullName;
    public string ServerAddress { get; private set; } = "";
    public List<Page> Shown { get; } = new();
    WebApplication? server;

    /// <summary>
    /// With a previous harness, no server is started: the previous one's server and address are
    /// taken over, and its saved preferences are copied in. The app then starts as a second launch
    /// with the settings of the first.
    /// </summary>
    public static async Task<AppHarness> StartAsync(AppHarness? previous = null)
    {
        var harness = new AppHarness();
        if (previous != null)
            harness.CopyFrom(previous);
        else
            await harness.StartServerAsync();
        harness.Launch();
        await WaitForPage<LoginPage>();
        return harness;
    }

    /// <summary>
    /// DataDir is new and empty, so File.Copy meets no existing file. The tuple moves server
    /// ownership: previous.server becomes null, so disposing the previous harness leaves the server
    /// running.
    /// </summary>
    void CopyFrom(AppHarness previous)
    {
        foreach (var file in Directory.GetFiles(previous.DataDir))
            File.Copy(file, Path.Combine(DataDir, Path.GetFileName(file)));
        (server, previous.server, ServerAddress) = (previous.server, null, previous.ServerAddress);
    }

    async Task StartServerAsync()
    {
        // Binding to port 0 makes the OS pick a free port. The listener is stopped before the
        // server binds that port itself.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        ServerAddress = $"127.0.0.1:{port}";
        server = EqCheckServer.InspectionServer.Build(new[] { "--urls", $"http://{ServerAddress}", "--Logging:LogLevel:Default=Warning" });
        await server.StartAsync();
    }

    void Launch()
    {
        // Clearing first means Lines holds only this launch's output. A second launch in the same
        // test drops the first one's lines.
        output.Clear();
        // A new process: the app's static state starts afresh.
        UserLoginInfo.IsLogin = UserLoginInfo.IsPopPage = UserLoginInfo.IsRefreshed = WebViewPage.IsWebView = false;
        BarcodePage.callback = string.Empty;
        // This is set before MainApplication is created, so the app's preferences land in this
        // harness's folder.
        Environment.SetEnvironmentVariable("ANDROID_HOST_DATA_DIR", DataDir);
        var application = new MainApplication(IntPtr.Zero, JniHandleOwnership.DoNotTransfer);
        application.OnCreate();
        // Subscribed after OnCreate, when Application.Current exists. Every page that appears from
        // then on is appended, under a lock on Shown.
        Microsoft.Maui.Controls.Application.Current!.PageAppearing += (_, page) => { lock (Shown) Shown.Add(page); };
        // Context.StartActivity here creates MainActivity, makes it the foreground activity and
        // runs its OnCreate before returning.
        application.StartActivity(new Intent(Intent.ActionMain).SetClass(application, typeof(MainActivity)));
    }

    public static MainActivity Activity => (MainActivity)Android.App.Activity.Foreground!;

    /// <summary>
    /// The cast throws while the window's page is not a Shell, such as during the splash.
    /// WaitForPage tests the type with a pattern instead.
    /// </summary>
    public static Shell CurrentShell => (Shell)Microsoft.Maui.Controls.Application.Current!.Windows[0].Page!;

    public static Page CurrentPage => CurrentShell.CurrentPage;

    public static IReadOnlyList<string> Lines => output.Lines;

    public static bool Printed(string line) => output.Lines.Contains(line);

    /// <summary>
    /// On timeout, the exception message carries every recorded line, so a failing wait shows what
    /// the app printed. With the default 10 s the condition is checked about 500 times.
    /// </summary>
    public static async Task WaitFor(Func<bool> condition, string what, int seconds = 10)
    {
        var until = DateTime.UtcNow.AddSeconds(seconds);
        while (!condition())
        {
            if (DateTime.UtcNow > until)
                throw new TimeoutException($"Waited {seconds} s for {what}. Printed:\n{string.Join("\n", output.Lines)}");
            await Task.Delay(20);
        }
    }

    public static async Task<T> WaitForPage<T>() where T : Page
    {
        await WaitFor(() => Microsoft.Maui.Controls.Application.Current?.Windows.FirstOrDefault()?.Page is Shell s && s.CurrentPage is T, typeof(T).Name);
        return (T)CurrentPage;
    }

    /// <summary>
    /// A missing element throws ArgumentException with its name rather than returning null.
    /// </summary>
    public static T Find<T>(Page page, string name) where T : Element => page.FindByName<T>(name) ?? throw new ArgumentException(name);

    /// <summary>
    /// Raises Clicked through IButtonController, as a tap would.
    /// </summary>
    public static void Click(Page page, string button) => ((IButtonController)Find<Button>(page, button)).SendClicked();

    /// <summary>
    /// Returns what MainActivity.OnKeyDown returns: true when the activity handled the Back key.
    /// </summary>
    public static bool Back() => Activity.OnKeyDown(Keycode.Back, new KeyEvent(KeyEventActions.Down, Keycode.Back));

    /// <summary>Types the address, account and password on LoginPage and presses 登 录.</summary>
    public async Task<LoginPage> LogIn(string user, string password, bool remember = true)
    {
        // LogIn only fills the fields and clicks; it does not wait for the result. Callers wait
        // for the next page or toast.
        var page = await WaitForPage<LoginPage>();
        Find<Entry>(page, "IpAddr").Text = ServerAddress;
        Find<Entry>(page, "userName").Text = user;
        Find<Entry>(page, "userPwd").Text = password;
        Find<CheckBox>(page, "remember").IsChecked = remember;
        Click(page, "submitButton");
        return page;
    }

    /// <summary>
    /// Only the harness still holding the server disposes it. After a hand-over the earlier harness
    /// has null here.
    /// </summary>
    public async ValueTask DisposeAsync()
    {
        if (server != null)
            await server.DisposeAsync();
    }

    /// <summary>
    /// Only Write(char) is overridden: TextWriter's other Write and WriteLine overloads end in it,
    /// so every character passes through here.
    /// </summary>
    sealed class LineRecorder(TextWriter inner) : TextWriter
    {
        readonly List<string> lines = new();
        readonly System.Text.StringBuilder current = new();

        public override System.Text.Encoding Encoding => inner.Encoding;

        /// <summary>
        /// Returns a copy taken under the lock, so callers can enumerate it while output keeps
        /// arriving.
        /// </summary>
        public IReadOnlyList<string> Lines { get { lock (lines) return lines.ToList(); } }

        public void Clear() { lock (lines) lines.Clear(); }

        public override void Write(char value)
        {
            lock (lines)
            {
                // A line counts only once '\n' arrives, and the '\r' of "\r\n" is trimmed.
                // Example: Write("a\r\nb") leaves Lines as ["a"] with "b" still pending.
                if (value == '\n') { lines.Add(current.ToString().TrimEnd('\r')); current.Clear(); }
                else current.Append(value);
            }
            inner.Write(value);
        }
    }
}
