using EqCheckLib;
using EqCheckLib.BLL;
using EqCheckLib.ViewModels;

namespace JalneVia.ViewModels
{
    /// <summary>
    /// The login page's server address, account and password, read from the saved settings; the
    /// saved password is kept encrypted and shown decrypted.
    /// </summary>
    public class LoginPageViewModel : BaseViewModel
    {
        public string IpAddr { get; set; }
        public string UserName { get; set; }
        public string UserPwd { get; set; }

        public LoginPageViewModel()
        {
            Title = "登录";
            IpAddr = UserLoginInfo.ServerIP;
            UserName = UserLoginInfo.UserName;
            string saved = UserLoginInfo.UserPwd;
            UserPwd = string.IsNullOrEmpty(saved) ? string.Empty : new Simple3Des("to").DecryptData(saved);
        }

        public async Task<UserLoginCallback?> LoginCommand(string userName, string userPwd)
        {
            // While a login runs, further calls return null, as PhotoSaveCommand does.
            if (IsBusy)
                return null;

            IsBusy = true;
            try
            {
                return await UserLoginInfo.eqCheckService.Login(userName, userPwd);
            }
            catch (Exception ex)
            {
                return new UserLoginCallback { Status = "FAIL", Message = ex.Message };
            }
            finally
            {
                IsBusy = false;
            }
        }
    }
}
