using ZXing.Net.Maui;

namespace JalneVia.Views;

/// <summary>
/// 扫码页: the first code read is left in callback for ItemsPage, then the page goes back.
/// </summary>
public partial class BarcodePage : ContentPage
{
    public static string callback = string.Empty;

    public BarcodePage()
    {
        InitializeComponent();
    }

    void BarcodesDetected(object? sender, BarcodeDetectionEventArgs e)
    {
        var first = e.Results.FirstOrDefault();
        if (first == null)
            return;

        barcodeReader.IsDetecting = false;
        Dispatcher.Dispatch(async () =>
        {
            callback = first.Value;
            await Navigation.PopAsync();
        });
    }
}
