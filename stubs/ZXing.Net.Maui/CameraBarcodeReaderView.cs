// Stand-in for the ZXing.Net.Maui packages, which the registry does not serve: the barcode camera
// view that BarcodePage shows and the builder call MauiProgram makes. The camera is a device: here
// the host hands the view a frame of pixels through OnFrame, which decodes it with the served
// ZXing.Net package and raises BarcodesDetected with what it read.
using ZXing;

namespace ZXing.Net.Maui
{
    public class BarcodeResult
    {
        public string Value { get; init; } = "";
    }

    public class BarcodeDetectionEventArgs : System.EventArgs
    {
        public BarcodeDetectionEventArgs(BarcodeResult[] results) => Results = results;

        public BarcodeResult[] Results { get; }
    }
}

namespace ZXing.Net.Maui.Controls
{
    public class CameraBarcodeReaderView : View
    {
        public bool IsDetecting { get; set; } = true;

        public event EventHandler<BarcodeDetectionEventArgs>? BarcodesDetected;

        /// <summary>A camera frame, 4 bytes a pixel in B, G, R, A order, row by row.</summary>
        public void OnFrame(byte[] bgra, int width, int height)
        {
            if (!IsDetecting)
                return;
            var source = new RGBLuminanceSource(bgra, width, height, RGBLuminanceSource.BitmapFormat.BGRA32);
            var results = new BarcodeReaderGeneric().DecodeMultiple(source);
            if (results is { Length: > 0 })
                BarcodesDetected?.Invoke(this, new BarcodeDetectionEventArgs(results.Select(r => new BarcodeResult { Value = r.Text }).ToArray()));
        }
    }

    public static class AppBuilderExtensions
    {
        public static MauiAppBuilder UseBarcodeReader(this MauiAppBuilder builder) => builder;
    }
}
