// Stand-in for the Android host (Mono.Android): the Android types and members that MainActivity,
// BootReceiver and MainApplication use. Attributes and enums hold their values (enum values are
// Android's own constants); an Intent holds its class and flags; Context.StartActivity creates that
// activity and calls its OnCreate; Finish marks an activity finished; Process.KillProcess ends the
// process; StrictMode policies and the status bar colour are kept and do nothing else.
namespace Android.Runtime
{
    public enum JniHandleOwnership { DoNotTransfer = 0, TransferLocalRef = 1, TransferGlobalRef = 2 }
}

namespace Android.Graphics
{
    public readonly record struct Color(byte A, byte R, byte G, byte B)
    {
        public static Color Argb(int alpha, int red, int green, int blue) => new((byte)alpha, (byte)red, (byte)green, (byte)blue);
    }
}

namespace Android.OS
{
    public class Bundle { }

    public static class Process
    {
        public static int MyPid() => Environment.ProcessId;

        public static void KillProcess(int pid)
        {
            if (pid == Environment.ProcessId)
                Environment.Exit(0);
            System.Diagnostics.Process.GetProcessById(pid).Kill();
        }
    }

    public static class StrictMode
    {
        public static ThreadPolicy? CurrentThreadPolicy { get; private set; }
        public static VmPolicy? CurrentVmPolicy { get; private set; }

        /// <summary>
        /// Policies are only stored, unlike Android, which enforces them: a violation is logged or,
        /// with PenaltyDeath, kills the app.
        /// </summary>
        public static void SetThreadPolicy(ThreadPolicy policy) => CurrentThreadPolicy = policy;
        public static void SetVmPolicy(VmPolicy policy) => CurrentVmPolicy = policy;

        public class ThreadPolicy
        {
            public IReadOnlyList<string> Rules { get; }
            ThreadPolicy(IReadOnlyList<string> rules) => Rules = rules;

            public class Builder
            {
                readonly List<string> rules = new();
                Builder Add(string rule) { rules.Add(rule); return this; }
                public Builder DetectDiskReads() => Add(nameof(DetectDiskReads));
                public Builder DetectDiskWrites() => Add(nameof(DetectDiskWrites));
                public Builder DetectNetwork() => Add(nameof(DetectNetwork));
                public Builder PenaltyLog() => Add(nameof(PenaltyLog));
                public ThreadPolicy Build() => new(rules.ToArray());
            }
        }

        public class VmPolicy
        {
            public IReadOnlyList<string> Rules { get; }
            VmPolicy(IReadOnlyList<string> rules) => Rules = rules;

            public class Builder
            {
                readonly List<string> rules = new();
                Builder Add(string rule) { rules.Add(rule); return this; }
                public Builder DetectLeakedSqlLiteObjects() => Add(nameof(DetectLeakedSqlLiteObjects));
                public Builder DetectLeakedClosableObjects() => Add(nameof(DetectLeakedClosableObjects));
                public Builder PenaltyLog() => Add(nameof(PenaltyLog));
                public Builder PenaltyDeath() => Add(nameof(PenaltyDeath));
                public VmPolicy Build() => new(rules.ToArray());
            }
        }
    }
}

namespace Android.Views
{
    public enum Keycode { Unknown = 0, Back = 4 }

    public enum KeyEventActions { Down = 0, Up = 1 }

    public class KeyEvent
    {
        public KeyEvent(KeyEventActions action, Keycode code) { Action = action; KeyCode = code; }
        public KeyEventActions Action { get; }
        public Keycode KeyCode { get; }
    }

    public class Window
    {
        public Android.Graphics.Color StatusBarColor { get; private set; }
        public void SetStatusBarColor(Android.Graphics.Color color) => StatusBarColor = color;
    }
}

namespace Android.Content.PM
{
    public enum LaunchMode { Multiple = 0, SingleTop = 1, SingleTask = 2, SingleInstance = 3 }

    [Flags]
    public enum ConfigChanges
    {
        Orientation = 0x80, ScreenLayout = 0x100, UiMode = 0x200, ScreenSize = 0x400, SmallestScreenSize = 0x800, Density = 0x1000,
    }
}

namespace Android.Content
{
    [Flags]
    public enum ActivityFlags { NewTask = 0x10000000 }

    public enum IntentFilterPriority { LowPriority = -1000, HighPriority = 1000 }

    public class Intent
    {
        public const string ActionMain = "android.intent.action.MAIN";
        public const string ActionBootCompleted = "android.intent.action.BOOT_COMPLETED";

        public Intent() { }
        public Intent(string action) => Action = action;

        public string? Action { get; }
        public Type? Component { get; private set; }
        public ActivityFlags Flags { get; private set; }

        /// <summary>
        /// The packageContext argument is ignored and the type itself is kept. Android builds a
        /// ComponentName from the context's package and the class.
        /// </summary>
        public Intent SetClass(Context packageContext, Type type) { Component = type; return this; }
        public Intent SetFlags(ActivityFlags flags) { Flags = flags; return this; }
    }

    public abstract class Context
    {
        public virtual Context ApplicationContext => Android.App.Application.Context;

        /// <summary>Creates the activity the intent names and calls its OnCreate, as Android does.</summary>
        public virtual void StartActivity(Intent intent)
        {
            // OnCreate runs before StartActivity returns. Android schedules the launch and creates
            // the activity later.
            var activity = (Android.App.Activity)Activator.CreateInstance(intent.Component ?? throw new ArgumentException("The intent names no activity."))!;
            activity.Intent = intent;
            Android.App.Activity.Foreground = activity;
            activity.PerformCreate();
        }
    }

    public abstract class BroadcastReceiver : Context
    {
        public abstract void OnReceive(Context context, Intent intent);
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class BroadcastReceiverAttribute : Attribute
    {
        public bool Enabled { get; set; }
        public bool Exported { get; set; }
    }
}

namespace Android.App
{
    using Android.Content;
    using Android.Content.PM;
    using Android.OS;
    using Android.Views;

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ActivityAttribute : Attribute
    {
        public string? Label { get; set; }
        public string? Theme { get; set; }
        public bool MainLauncher { get; set; }
        public LaunchMode LaunchMode { get; set; }
        public ConfigChanges ConfigurationChanges { get; set; }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ApplicationAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class IntentFilterAttribute : Attribute
    {
        public IntentFilterAttribute(string[] actions) => Actions = actions;
        public string[] Actions { get; }
        public int Priority { get; set; }
    }

    public class Application : Context
    {
        static Application? current;

        public Application(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) => current = this;

        /// <summary>The running application, as Android.App.Application.Context gives it.</summary>
        public static Context Context => current ?? throw new InvalidOperationException("No application has been created.");

        public virtual void OnCreate() { }
    }

    public class Activity : Context
    {
        /// <summary>The activity last started, the one the screen shows (for the host's keys).</summary>
        public static Activity? Foreground { get; internal set; }

        public Intent? Intent { get; set; }

        public Window Window { get; } = new();

        protected virtual void OnCreate(Bundle? savedInstanceState) { }

        /// <summary>
        /// Returns false for every key. Android's Activity returns true for Back and acts on it
        /// when the key is released.
        /// </summary>
        public virtual bool OnKeyDown(Keycode keyCode, KeyEvent e) => false;

        /// <summary>True once Finish has been called: the activity has left the screen.</summary>
        public bool IsFinishing { get; private set; }

        /// <summary>
        /// Only sets the flag; Android also pauses, stops and destroys the activity. Foreground
        /// here still points at it.
        /// </summary>
        public void Finish() => IsFinishing = true;

        internal void PerformCreate() => OnCreate(null);
    }
}
