/*
 * Starts the MAUI application by loading its XAML markup, then making a splash page the first root
 * page shown.
 */
using Microsoft.Maui.Controls;
using Plugin.LocalNotification;
using JalneVia.Services;
using JalneVia.Views;

namespace JalneVia
{
    public partial class App : Application
    {
        public App()
        {
            // Runs first so resources declared in the app's XAML exist before any page is created.
            InitializeComponent();
            MainPage = new SplashPage();
        }

        void OnLocalNotificationTapped(Plugin.LocalNotification.EventArgs.NotificationEventArgs e)
        {
        }

        protected override void OnStart()
        {
        }

        protected override void OnSleep()
        {
        }

        protected override void OnResume()
        {
        }
    }
}
