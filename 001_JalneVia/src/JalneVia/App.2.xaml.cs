using Microsoft.Maui.Controls;
using Plugin.LocalNotification;
using Plugin.LocalNotification.EventArgs;
using JalneVia.Views;
using JalneVia.Services;

namespace JalneVia
{
    public partial class App : Application
    {
        public App()
        {
            InitializeComponent();

            
            // The splash page is built only after InitializeComponent has merged Colors.xaml and
            // Styles.xaml, which its resource lookups need.
            MainPage = new SplashPage();
        }

        void OnLocalNotificationTapped(NotificationEventArgs e)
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
