/*
 * Hosts a web view that shows a loading overlay while pages load, moves back and forward through
 * its history from buttons and a left-swipe, and reads the device location. Opening a URL whose
 * address contains "marketingList" triggers a single location lookup. That lookup turns a position
 * into a readable address and toasts it. Permission checks, a one-off fix, continuous tracking
 * with its handlers, and a coordinate-to-address call over HTTP are also offered for callers.
 */
using Microsoft.Maui.ApplicationModel;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Devices.Sensors;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using static Microsoft.Maui.ApplicationModel.Permissions;
using Microsoft.Maui.Devices;
using Microsoft.Maui.Layouts;
using EqCheckLib;

namespace JalneVia.Views;

public partial class WebViewPage : ContentPage
{
    /// <summary>
    /// Shared by every instance: set by whichever page appeared or disappeared last, so it reads
    /// true only while one of these pages is on screen.
    /// </summary>
    public static bool IsWebView = false;
    public WebViewPage()
    {
		InitializeComponent();
        Title = "示例商城";
        webView1.Source = new UrlWebViewSource { Url = "http://www.demo-store.example/" };
    }
        
    public WebViewPage(string url, string title)
    {
        InitializeComponent();
        Title = title;
        webView1.Source = new UrlWebViewSource { Url = url };
        // Runs without awaiting. ContinueWith may resume off the UI thread, so the toast goes
        // through Dispatcher. It shows the base exception's message on failure, or the status name
        // (for example "Granted") on success.
        CheckAndRequestLocationPermission().ContinueWith(t => Dispatcher.Dispatch(() => MsgToast.Short(t.IsFaulted ? t.Exception!.GetBaseException().Message : t.Result.ToString())));
    }
    protected override void OnAppearing()
    {
        base.OnAppearing();
        IsWebView = true;
    }
    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        IsWebView = false;
    }
    private async void webView1_Navigating(object sender, WebNavigatingEventArgs e)
    {
        overlay.IsVisible = true;
        loading.IsVisible = true;
        loading.IsRunning = true;

        // The flag is set before the await, so overlapping navigations start only one lookup. It
        // stays set even if the lookup fails or is declined.
        if (e.Url != null && e.Url.ToString().Contains("marketingList") && !UserLoginInfo.IsGetLocation)
        {
            UserLoginInfo.IsGetLocation = true;
            await GetCurrentLocationAndAddress();
        };

    }
    private void webView1_Navigated(object sender, WebNavigatedEventArgs e)
    {
        overlay.IsVisible = false;
        loading.IsVisible = false;
        loading.IsRunning = false;
    }

    /// <summary>
    /// Returns true when it stepped back in the web history. Returns false when history was empty
    /// and it popped this page instead; that pop is not awaited.
    /// </summary>
    public bool GoBackword()
    {
        var canGoBack = webView1.CanGoBack;
        if (canGoBack)
        {
            webView1.GoBack();
            return canGoBack;
        }
        else
        {
            this.Navigation.PopAsync();
            return canGoBack;
        }
        
    }
    public void backword_Clicked(object sender, EventArgs args)
    {
        this.GoBackword();
    }
    public void foreword_Clicked(object sender, EventArgs args)
    {
        if (webView1.CanGoForward)
        {
            webView1.GoForward();
        }
        else
        {
            MsgToast.Short("没有缓存页面了.");
        }
    }

    private void OnPanUpdated(object? sender, PanUpdatedEventArgs e)
    {
        if (e.StatusType == GestureStatus.Running)
        {
            // 左滑检测
            if (e.TotalX < -80 && Math.Abs(e.TotalX) > Math.Abs(e.TotalY))
            {
                if (webView1.CanGoBack)
                {
                    webView1.GoBack();
                }
                else
                {
                    MsgToast.Short("没有缓存页面了.");
                }
            }
        }
    }

    public async Task<PermissionStatus> CheckAndRequestLocationPermission()
    {
        // Granted returns at once with no prompt. On iOS a Denied status is returned as is, since
        // the system will not show the prompt again there. Every other case asks the user.
        PermissionStatus? status = await Permissions.CheckStatusAsync<LocationWhenInUse>();
        if (status == PermissionStatus.Granted)
        {
            return status.Value;
        }
        if (status == PermissionStatus.Denied && DeviceInfo.Platform == DevicePlatform.iOS)
        {
            return status.Value;
        }
        status = await Permissions.RequestAsync<LocationWhenInUse>();
        return status.Value;
    }

    /// <summary>
    /// Returns null when permission is not granted, when no fix arrives, or when any exception is
    /// thrown. The caller cannot tell these cases apart.
    /// </summary>
    public async Task<Location?> GetCurrentLocation()
    {
        try
        {
            PermissionStatus? status = await CheckAndRequestLocationPermission();
            if (status != PermissionStatus.Granted)
            {
                return null;
            }

            var request = new GeolocationRequest(GeolocationAccuracy.Medium, TimeSpan.FromSeconds(10));

            Location? location = await Geolocation.Default.GetLocationAsync(request);

            if (location != null)
            {
                Console.WriteLine($"纬度: {location.Latitude}, 经度: {location.Longitude}, 海拔: {location.Altitude}");
                return location;
            }
        }
        catch (FeatureNotSupportedException)
        {

        }
        catch (FeatureNotEnabledException)
        {

        }
        catch (PermissionException)
        {
        }
        catch (Exception)
        {
        }

        return null;
    }

    /// <summary>
    /// Each call attaches the handlers again; a start that fails toasts why and detaches them. Pair
    /// every started call with one StopTracking so the handlers do not run twice.
    /// </summary>
    public async void TrackLocation()
    {
        try
        {
            var request = new GeolocationListeningRequest(GeolocationAccuracy.Medium, TimeSpan.FromSeconds(10));
            // Handlers are attached before listening starts, so the first update raised after the
            // start reaches them.
            Geolocation.Default.LocationChanged += Geolocation_LocationChanged;
            Geolocation.Default.ListeningFailed += Geolocation_ListeningFailed;

            await Geolocation.Default.StartListeningForegroundAsync(request);
        }
        catch (Exception ex)
        {
            Geolocation.Default.LocationChanged -= Geolocation_LocationChanged;
            Geolocation.Default.ListeningFailed -= Geolocation_ListeningFailed;
            MsgToast.Short(ex.Message);
        }
    }
    private async void Geolocation_LocationChanged(object? sender, GeolocationLocationChangedEventArgs e)
    {
        try
        {
            var location = e.Location;

            var placemarks = await Geocoding.Default.GetPlacemarksAsync(location);
            var placemark = placemarks?.FirstOrDefault();

            if (placemark != null)
            {
                var myAddress = $"您当前位置: {placemark.Locality}, {placemark.Thoroughfare} {placemark.SubThoroughfare}";
                MsgToast.Short(myAddress);
                // The address is serialized as a JSON string, so quotes and backslashes in it are
                // escaped and form a valid JavaScript string literal. The script expects the
                // loaded page to contain an element with id 'loc'.
                var jsCode = "document.getElementById('loc').innerText = " + JsonConvert.SerializeObject(myAddress) + ";";
                await webView1.EvaluateJavaScriptAsync(jsCode);
            }
        }
        catch (Exception ex)
        {
            await DisplayAlert("发生错误", ex.Message, "OK");
        }
    }

    private void Geolocation_ListeningFailed(object? sender, GeolocationListeningFailedEventArgs e)
    {

    }

    public void StopTracking()
    {
        Geolocation.Default.LocationChanged -= Geolocation_LocationChanged;
        Geolocation.Default.ListeningFailed -= Geolocation_ListeningFailed;
        // Handlers are removed before listening stops; TrackLocation attaches them again on the
        // next start.
        Geolocation.Default.StopListeningForeground();
    }

    public Command GetLocationCommand { get; }
    private string _address;
    public string Address
    {
        get => _address;
        set
        {
            _address = value;
        }
    }
    private async Task GetCurrentLocationAndAddress()
    {
        try
        {
            var status = await Permissions.CheckStatusAsync<LocationWhenInUse>();
            if (status != PermissionStatus.Granted)
            {
                // An in-app dialog is shown before the system prompt. Declining either one returns
                // without a toast or an Address change.
                var result = await DisplayAlert("获取位置权限", "获取您的位置信息以便更好为您匹配附近商家", "同意", "不同意");
                if (result == false)
                    return;
                status = await Permissions.RequestAsync<LocationWhenInUse>();
                if (status != PermissionStatus.Granted)
                    return;
  
            }

            // 获取位置信息
            var location = await Microsoft.Maui.Devices.Sensors.Geolocation.Default.GetLocationAsync();
            if (location == null)
            {
                Address = "无法获取当前位置";
                MsgToast.Short(Address);
                // Returns here so the toast below does not show this message a second time.
                return;
            }

            // 获取地址信息
            var placemarks = await Geocoding.Default.GetPlacemarksAsync(location);
            var placemark = placemarks?.FirstOrDefault();
            if (placemark != null)
            {
                Address = $"当前位置: {placemark.Locality}, {placemark.Thoroughfare} {placemark.SubThoroughfare}";
            }
            else
            {
                Address = "无法获取地址信息";
            }
        }
        catch (Exception ex)
        {
            Address = "发生错误: " + ex.Message;
        }
        MsgToast.Short(Address);
    }
    public async Task<string> GetAddressFromCoordinates(double latitude, double longitude)
    {
        string mapApiKey = "YOUR_AMAP_API_KEY";
        // The query puts longitude before latitude in the location parameter.
        string url = $"https://restapi.amap.com/v3/geocode/regeo?key={mapApiKey}&location={longitude},{latitude}";
        using var client = new HttpClient();

        // Network and HTTP errors from this call are not caught and reach the caller.
        var response = await client.GetStringAsync(url);

        dynamic data = JsonConvert.DeserializeObject(response);
        // A status of "1" marks a successful reply; any other value returns the fixed failure text
        // instead of an address.
        if (data.status == "1")
        {
            return data.regeocode.formatted_address;
        }
        else
        {
            return "地址解析失败";
        }
    }
}
