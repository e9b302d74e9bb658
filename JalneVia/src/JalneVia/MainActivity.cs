/*
 * Hosts the MAUI app and applies startup settings: it stores the application context, sets up
 * shared services, StrictMode policies, a network-type toast and the badge count. It also
 * intercepts the Back key. Back first tries to go back in an open web view page, then defers to
 * pop-up pages, and otherwise requires a second press within two seconds before it clears the
 * login flag and kills the process.
 */
using System;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using EqCheckLib;
using Microsoft.Maui;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Networking;

namespace JalneVia
{
    [Activity(Label = "点检通", Theme = "@style/Maui.SplashTheme", MainLauncher = true, LaunchMode = LaunchMode.SingleTop, ConfigurationChanges = ConfigChanges.ScreenSize | ConfigChanges.Orientation | ConfigChanges.UiMode | ConfigChanges.ScreenLayout | ConfigChanges.SmallestScreenSize | ConfigChanges.Density)]
    public class MainActivity : MauiAppCompatActivity
    {
        /// <summary>
        /// Static handle to the application context, overwritten on each OnCreate so code outside
        /// the activity can reach it.
        /// </summary>
        public static Context AppContext;
        private DateTime? lastBackKeyDownTime;

        protected override void OnCreate(Bundle? savedInstanceState)
        {
            AppContext = ApplicationContext;
            // Starting one minute in the past puts the first Back press outside the two-second
            // window, so it shows the toast instead of exiting.
            lastBackKeyDownTime = DateTime.Now.AddMinutes(-1);
            this.Window.SetStatusBarColor(Android.Graphics.Color.Argb(255, 0x00, 0xAA, 0xAA));
            base.OnCreate(savedInstanceState);
            // These shared services live on UserLoginInfo, so other code uses whatever instance
            // the latest OnCreate assigned.
            UserLoginInfo.eqCheckService = new JalneVia.Services.EqCheckService();
            UserLoginInfo.mauiBadgerService = new JalneVia.Platforms.MauiBadgerService();
            StrictMode.SetThreadPolicy((new StrictMode.ThreadPolicy.Builder()).DetectDiskReads().DetectDiskWrites().DetectNetwork().PenaltyLog().Build());
            // The VM policy includes PenaltyDeath, so a detected leaked SQLite or closable object
            // ends the process rather than only logging.
            StrictMode.SetVmPolicy((new StrictMode.VmPolicy.Builder()).DetectLeakedSqlLiteObjects().DetectLeakedClosableObjects().PenaltyLog().PenaltyDeath().Build());
            //判断网络类型
            var profiles = Connectivity.ConnectionProfiles;
            if (profiles.Contains(Microsoft.Maui.Networking.ConnectionProfile.WiFi))
                MsgToast.Short("当前网络为Wifi连接");
            else if (profiles.Contains(Microsoft.Maui.Networking.ConnectionProfile.Cellular))
                MsgToast.Short("当前网络为移动数据");
            else
                MsgToast.Short("网络未连接，请检查网络！");


            // 示例：设置角标数量
            MauiBadgerEntity entity = new MauiBadgerEntity
            {
                Title = "",
                Text = "",
                Count = 5
            };

            // Sets the badge count to the fixed value of 5 through the service created above.
            UserLoginInfo.mauiBadgerService.PlatformSetNotificationCount(entity);
        }
        public override bool OnKeyDown(Keycode keycode, KeyEvent e)
        {

            if (keycode == Keycode.Back && e.Action == KeyEventActions.Down)
            {
                // For example, a press at t=0 stores the time, and a press at t=1.5s falls within
                // the window and exits. A press at t=3s re-arms the timer instead.
                if (!lastBackKeyDownTime.HasValue || (DateTime.Now - lastBackKeyDownTime.Value) > TimeSpan.FromSeconds(2))
                {

                    if (JalneVia.Views.WebViewPage.IsWebView)
                    {
                        // A true result from GoBackword means the web view handled the press, so
                        // no toast is shown and the timer is not re-armed.
                        if (!(((JalneVia.Views.WebViewPage)Shell.Current.CurrentPage).GoBackword()))
                        {
                            // While a pop-up page is open, the default Back handling runs without
                            // arming the exit timer.
                            if (UserLoginInfo.IsPopPage)
                            {
                                return base.OnKeyDown(keycode, e);
                            }
                            MsgToast.Short("再按一次退出点检系统");
                            lastBackKeyDownTime = DateTime.Now;
                        }
                    }
                    else
                    {
                        if (UserLoginInfo.IsPopPage)
                        {
                            return base.OnKeyDown(keycode, e);
                        }
                        MsgToast.Short("再按一次退出点检系统");
                        lastBackKeyDownTime = DateTime.Now;
                    }
                }
                else
                {
                    UserLoginInfo.IsLogin = false;
                    Process.KillProcess(Process.MyPid());
                }
                return true;  // 表示已处理
            }
            // Other keys, and Back events whose action is not Down, get default handling.
            return base.OnKeyDown(keycode, e);
        }

        public Android.Webkit.WebView? GetCurrentWebView()
        {
            // Null-conditionals yield null when there is no application or main page, and
            // LastOrDefault yields null for an empty stack.
            var page = Microsoft.Maui.Controls.Application.Current?.MainPage?.Navigation.NavigationStack.LastOrDefault();
            if (page != null)
            {
                var webView = page.FindByName<Microsoft.Maui.Controls.WebView>("webView1");
                if (webView != null)
                {
                    // A native view is returned only once a handler is attached and its platform
                    // view is an Android WebView.
                    if (webView.Handler?.PlatformView is Android.Webkit.WebView nativeWebView)
                    {
                        return nativeWebView;
                    }
                }
            }
            return null;
        }
    }
}
