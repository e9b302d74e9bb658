/*
 * Collects the server IP, account and password, checks that account and password are filled,
 * encrypts the password and passes it to the view model's login call. On a "PASS" status it writes
 * the account, IDs and, if requested, the encrypted password into the shared UserLoginInfo state,
 * then sets the login and refresh flags and navigates to the items page. Other statuses end with a
 * toast.
 */
using JalneVia.ViewModels;

namespace JalneVia.Views;

/// <summary>
/// 登陆界面
/// </summary>
public partial class LoginPage : ContentPage
{
    LoginPageViewModel viewModel;

    /// <summary>
    /// 登陆初始化
    /// </summary>
    public LoginPage()
    {
        InitializeComponent();
        // The view model is created here because the next lines prefill the fields from its
        // values.
        BindingContext = viewModel = new LoginPageViewModel();	// 用登录视图模型来绑定UI和数据
        IpAddr.Text = EqCheckLib.UserLoginInfo.ServerIP;     // 获取ip            
        userName.Text = viewModel.UserName;			// 获取账号
        userPwd.Text = viewModel.UserPwd;		    // 获取密码
        submitButton.Clicked += submitButton_Clicked;   //登入按钮事件
    }

    /// <summary>
    /// 登录按钮点击
    /// </summary>
    private async void submitButton_Clicked(object? sender, EventArgs e)
    {
        try
        {
            // The IP is stored globally before validation, so it is kept even when the login is
            // rejected.
            EqCheckLib.UserLoginInfo.ServerIP = IpAddr.Text;    // ip

            EqCheckLib.Simple3Des des = new EqCheckLib.Simple3Des("to");   // 实例化3DES加密解密类
            string userName = this.userName.Text;  // 传入账号
            string userPwd = this.userPwd.Text;	    // 传入密码
            if (string.IsNullOrEmpty(userName))
            {
                EqCheckLib.MsgToast.Short("账号不可为空");
                return;
            }
            if (string.IsNullOrEmpty(userPwd))
            {
                EqCheckLib.MsgToast.Short("密码不可为空");
                return;
            }

            // Only the encrypted form reaches the view model and may be remembered.
            userPwd = des.EncryptData(userPwd);      // 传入加密后的密码

            EqCheckLib.BLL.UserLoginCallback cb = await viewModel.LoginCommand(userName, userPwd);

            // Only "PASS" goes on to set the flags and navigate; every other status returns after
            // a toast.
            switch (cb.Status)
            {
                case "PASS":
                    // 设置帐号，账号ID，登出ID记录到全局
                    EqCheckLib.UserLoginInfo.UserName = userName;      // 获取账号信息
                    EqCheckLib.UserLoginInfo.UserID = cb.UserID;       // 获取账号信息
                    EqCheckLib.UserLoginInfo.LoginID = cb.LoginID;  // 获取账号信息
                    // When unchecked, the stored password is cleared to an empty string.
                    if (remember.IsChecked)
                        EqCheckLib.UserLoginInfo.UserPwd = userPwd;   // 获取账号信息
                    else
                        EqCheckLib.UserLoginInfo.UserPwd = "";        // 获取账号信息
                    break;
                case "FAIL":
                    EqCheckLib.MsgToast.Short(cb.Message);
                    return;
                default:
                    EqCheckLib.MsgToast.Short("Unknow Error Code");
                    return;
            }

            // 设置为已登录
            EqCheckLib.UserLoginInfo.IsLogin = true;
            // 刷新项目列表
            EqCheckLib.UserLoginInfo.IsRefreshed = true;

            // 关闭登录页面，进入系统主页面
            await Shell.Current.GoToAsync(new ShellNavigationState(ItemsPage.pageName));
        }
        catch (Exception ex)
        {
            // The flags may already be set if navigation throws.
            EqCheckLib.MsgToast.Short(ex.Message);
        }
    }

    protected override void OnAppearing()
    {
        base.OnAppearing();

        // The flag is true only while this page is showing.
        EqCheckLib.UserLoginInfo.IsPopPage = true;
    }
    protected override void OnDisappearing()
    {
        base.OnDisappearing();

        EqCheckLib.UserLoginInfo.IsPopPage = false;
    }
}
