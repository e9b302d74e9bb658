namespace JalneVia.Views;

/// <summary>
/// 启动页: shows the app's name, then hands over to the shell.
/// </summary>
public partial class SplashPage : ContentPage
{
    public SplashPage()
    {
        InitializeComponent();
    }

    protected override async void OnAppearing()
    {
        base.OnAppearing();

        await Task.Delay(TimeSpan.FromSeconds(1));
        Application.Current!.MainPage = new AppShell();
    }
}
