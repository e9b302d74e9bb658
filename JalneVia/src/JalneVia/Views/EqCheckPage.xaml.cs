/*
 * Shows one inspection item and records its result. The constructor binds the view model and
 * disables submission if the item is already marked inspected. The camera button and the submit
 * button both take a photo, copy it into the cache directory, and send its path, the result label
 * text and the remark through PhotoSaveCommand. A FAIL reply shows its description as a toast and
 * keeps the page open; any other reply sets the refresh flag and pops back. The switch handler
 * sets the result label to PASS or FAIL, skipping its first toggle event.
 */
using EqCheckLib;
using EqCheckLib.BLL;
using EqCheckLib.ViewModels;


namespace JalneVia.Views;

public partial class EqCheckPage : ContentPage
{
    public EqCheckDetailViewModel viewModel;
    /// <summary>
    /// Starts true so the first switch toggle event is skipped and leaves the label as it is.
    /// </summary>
    bool bFirst;


    public EqCheckPage(EqCheckDetailViewModel eqCheckData)
    {
        bFirst = true;
        InitializeComponent();
        BindingContext = viewModel = eqCheckData;
        // Only this exact status string locks the button; any other status leaves submission
        // enabled.
        if (viewModel.Item.Status == "已点检")
        {
            submitButton.IsEnabled = false;
            submitButton.Text = "已点检，无需重复点检";
        }
    }


    void camera_Clicked(object sender, EventArgs e)
    {
        submit_Clicked();
    }

    void submit_Clicked(object sender, EventArgs e)
    {
        submit_Clicked();
    }

    /// <summary>
    /// A null path means capture is unsupported or the photo was cancelled, so nothing is uploaded.
    /// </summary>
    async void submit_Clicked()
	{
        try
        {
            var imagePaths = await TakePhoto();
            if (imagePaths == null)
            {
                return;
            }

            //获取检查结果
            string result = checkResult.Text;
            string remark = remarkEntry.Text;

            UploadCallback callback = await viewModel.PhotoSaveCommand(viewModel.Item.GuidID, imagePaths, result, remark);
            if (callback.result == "FAIL")
            {
                EqCheckLib.MsgToast.Short(callback.desc);
                return;
            }
            // Set only after a reply other than FAIL, just before leaving the page.
            UserLoginInfo.IsRefreshed = true;
            EqCheckLib.MsgToast.Short("点检完成，请进行下一个项目的点检");
            await Navigation.PopAsync();
        }
        catch (Exception ex)
        {
            // 弹出错误提示
            await DisplayAlert("Error", ex.Message, "OK");
        }
    }

    private async void OnCheckResultSwitchToggled(object sender, ToggledEventArgs args)
    {
        // The flag is cleared only after the 300 ms delay, so any toggle during that window is
        // also skipped.
        if (bFirst)
        {
            await Task.Delay(300); // 300 毫秒延迟，确保 UI 更新完成
            bFirst = false;
            return;
        }
        try
        {
            // 检查 Switch 的状态

            if (args.Value) // 打开状态
            {
                checkResult.Text = "PASS";
                checkResult.TextColor = Color.FromArgb("#00FF00");  // 绿色
            }
            else // 关闭状态
            {
                checkResult.Text = "FAIL";
                checkResult.TextColor = Color.FromArgb("#FF0000");  // 红色
            }
        }
        catch (Exception)
        {

        }
    }

    public async Task<string> CheckPermissionsCamera()
    {
        //判断CAMERA权限
        var status = await Microsoft.Maui.ApplicationModel.Permissions.CheckStatusAsync<Permissions.Camera>();
        if (status != PermissionStatus.Granted)
        {
            // The permission is requested only when it is not already granted; the status is
            // returned as its enum name.
            status = await Microsoft.Maui.ApplicationModel.Permissions.RequestAsync<Permissions.Camera>();
        }
        return status.ToString();
    }

    public async Task<string> CheckPermissionsLocation()
    {
        //请求获取定位权限
        var status = await Microsoft.Maui.ApplicationModel.Permissions.CheckStatusAsync<Permissions.LocationWhenInUse>();
        if (status != PermissionStatus.Granted)
        {
            status = await Microsoft.Maui.ApplicationModel.Permissions.RequestAsync<Permissions.LocationWhenInUse>();
        }
        return status.ToString();
    }

    public async Task<string> TakePhoto()
    {
        await CheckPermissionsCamera();
        //从摄像头中获取图片（返回的结果是图片文件的路径）
        if (MediaPicker.Default.IsCaptureSupported)
        {
            FileResult photo = await MediaPicker.Default.CapturePhotoAsync();
            if (photo != null)
            {
                // save the file into local storage
                string localFilePath = Path.Combine(FileSystem.CacheDirectory, photo.FileName);

                using Stream sourceStream = await photo.OpenReadAsync();
                using FileStream localFileStream = File.OpenWrite(localFilePath);

                await sourceStream.CopyToAsync(localFileStream);
                return localFilePath;
            }
        }
        // Reached when capture is unsupported or CapturePhotoAsync returns null.
        return null;
    }
}
