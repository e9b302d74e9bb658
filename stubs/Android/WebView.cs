// Stand-in for the phone's web view (Android.Webkit.WebView), the platform view of the handler
// that MauiAppCompatActivity gives each MAUI WebView that comes onto its window. It loads the
// WebView's address when attached and whenever its Source changes, an address the host follows as
// a tap on a link in the shown page (Follow), and the previous / next address on the WebView's
// GoBack / GoForward: each time it raises Navigating (a Cancel set there stops it), fetches the
// address with HttpClient and raises Navigated with Success, or Failure for a failing status or no
// reply, writing one line `Web: <address> <result>` to standard output (the screen here). It keeps
// the page history behind CanGoBack / CanGoForward. It renders no HTML and runs no scripts.
using Microsoft.Maui;
using Microsoft.Maui.Controls;

namespace Android.Webkit
{
    public class WebView
    {
        static readonly HttpClient http = new();

        readonly Microsoft.Maui.Controls.WebView view;
        readonly List<string> history = new();
        int current = -1;

        public WebView(Microsoft.Maui.Controls.WebView view)
        {
            this.view = view;
            IWebViewController controller = view;
            controller.GoBackRequested += (_, _) => Step(-1, WebNavigationEvent.Back);
            controller.GoForwardRequested += (_, _) => Step(1, WebNavigationEvent.Forward);
            view.PropertyChanged += (_, e) =>
            {
                if (e.PropertyName == nameof(view.Source))
                    LoadSource();
            };
            LoadSource();
        }

        /// <summary>The phone's web view behind a MAUI WebView: its handler's platform view.</summary>
        public static WebView? Of(Microsoft.Maui.Controls.WebView view) => view.Handler?.PlatformView as WebView;

        /// <summary>Follows a link with this address in the shown page.</summary>
        public Task Follow(string url) => Load(url, WebNavigationEvent.NewPage);

        void LoadSource()
        {
            if (view.Source is UrlWebViewSource { Url: { } url })
                _ = Load(url, WebNavigationEvent.NewPage);
        }

        void Step(int by, WebNavigationEvent kind)
        {
            int to = current + by;
            if (to >= 0 && to < history.Count)
                _ = Load(history[to], kind, to);
        }

        /// <summary>Loads the address; a new page drops the pages ahead of the current one, a step (to) moves to that page of the history.</summary>
        async Task Load(string url, WebNavigationEvent kind, int? to = null)
        {
            IWebView web = view;
            if (web.Navigating(kind, url))
                return;
            var result = WebNavigationResult.Success;
            try
            {
                using var reply = await http.GetAsync(url);
                if (!reply.IsSuccessStatusCode)
                    result = WebNavigationResult.Failure;
            }
            catch (Exception)
            {
                result = WebNavigationResult.Failure;
            }
            if (to is int step)
                current = step;
            else
            {
                history.RemoveRange(current + 1, history.Count - current - 1);
                history.Add(url);
                current = history.Count - 1;
            }
            web.CanGoBack = current > 0;
            web.CanGoForward = current < history.Count - 1;
            Console.WriteLine($"Web: {url} {result}");
            web.Navigated(kind, url, result);
        }
    }
}
