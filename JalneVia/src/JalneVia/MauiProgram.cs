/*
 * Builds the MAUI app. UserLoginInfo gets its preferences store before the builder starts. The
 * builder then adds the app, the community toolkit, local notifications and the barcode reader.
 */
using CommunityToolkit.Maui;
using EqCheckLib;
using JalneVia.Services;
using Plugin.LocalNotification;
using ZXing.Net.Maui.Controls;

namespace JalneVia
{
    public static class MauiProgram
    {
        public static MauiApp CreateMauiApp()
        {
            UserLoginInfo.Init(new UserPreferences());

            var builder = MauiApp.CreateBuilder();
            builder
                .UseMauiApp<App>()
                .UseMauiCommunityToolkit()
                .UseLocalNotification()
                .UseBarcodeReader();

            return builder.Build();
        }
    }
}
