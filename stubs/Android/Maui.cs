// Stand-in for MAUI's Android-only layer (Microsoft.Maui.MauiApplication and
// MauiAppCompatActivity), which brings the app up as a phone would: the application installs the
// device stand-ins and builds the MauiApp; the activity creates the app's window, gives it a window
// handler with no platform view behind it, creates each Shell page as it is shown, as the
// platform's renderer does, and gives each WebView on the window a handler whose platform view is
// the phone's web view. Back goes to the window, and finishes the activity when nothing there
// handles it.
using Android.OS;
using Android.Views;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Handlers;
using Microsoft.Maui.Hosting;

namespace Microsoft.Maui
{
    public abstract class MauiApplication : Android.App.Application
    {
        protected MauiApplication(IntPtr handle, Android.Runtime.JniHandleOwnership ownership) : base(handle, ownership) { }

        public static MauiApplication Current { get; private set; } = null!;

        public IServiceProvider Services { get; private set; } = null!;

        public IApplication Application { get; private set; } = null!;

        protected abstract MauiApp CreateMauiApp();

        sealed class HostApplicationHandler : ApplicationHandler
        {
            protected override object CreatePlatformElement() => new();
        }

        public override void OnCreate()
        {
            HostDevice.Install();
            Current = this;
            var mauiApp = CreateMauiApp();
            Services = mauiApp.Services;
            Application = Services.GetRequiredService<IApplication>();
            var handler = new HostApplicationHandler();
            handler.SetMauiContext(new MauiContext(Services));
            Application.Handler = handler;
            base.OnCreate();
        }
    }

    public class MauiAppCompatActivity : Android.App.Activity
    {
        IWindow? window;

        sealed class HostWindowHandler : WindowHandler
        {
            protected override object CreatePlatformElement() => new();
        }

        sealed class HostWebViewHandler : WebViewHandler
        {
            protected override object CreatePlatformView() => new Android.Webkit.WebView((Microsoft.Maui.Controls.WebView)VirtualView);
        }

        protected override void OnCreate(Bundle? savedInstanceState)
        {
            base.OnCreate(savedInstanceState);
            var context = new MauiContext(MauiApplication.Current.Services);
            var window = (Microsoft.Maui.Controls.Window)MauiApplication.Current.Application.CreateWindow(new ActivationState(context));
            var handler = new HostWindowHandler();
            handler.SetMauiContext(context);
            window.Handler = handler;
            window.ChildAdded += (_, e) => Show(e.Element as Page);
            window.DescendantAdded += (_, e) =>
            {
                if (e.Element is Microsoft.Maui.Controls.WebView web)
                {
                    var webHandler = new HostWebViewHandler();
                    webHandler.SetMauiContext(context);
                    web.Handler = webHandler;
                }
            };
            Show(window.Page);
            this.window = window;
        }

        /// <summary>A Shell's current page is made when it is shown, and whenever it navigates to another item.</summary>
        static void Show(Page? page)
        {
            if (page is not Shell shell)
                return;
            shell.PropertyChanged += (_, e) =>
            {
                if (e.PropertyName == nameof(Shell.CurrentItem))
                    CreateCurrentContent(shell);
            };
            CreateCurrentContent(shell);
        }

        static void CreateCurrentContent(Shell shell)
        {
            if (shell.CurrentItem?.CurrentItem?.CurrentItem is IShellContentController content)
                content.GetOrCreateContent();
        }

        /// <summary>The phone's default: Back goes to the window (a Shell goes back a page if it can); unhandled, the activity finishes.</summary>
        public override bool OnKeyDown(Keycode keyCode, KeyEvent e)
        {
            if (keyCode != Keycode.Back)
                return false;
            if (window?.BackButtonClicked() != true)
                Finish();
            return true;
        }
    }
}
