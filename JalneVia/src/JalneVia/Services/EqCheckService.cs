/*
 * Each call becomes one GET through a single shared HttpClient. The server address is read from
 * UserLoginInfo.ServerIP on every call, so a changed address applies to the next request. The
 * reply body is parsed by Newtonsoft into the type the caller asks for.
 */
using EqCheckLib;
using EqCheckLib.BLL;
using EqCheckLib.BLL.TS;
using Newtonsoft.Json;

namespace JalneVia.Services
{
    /// <summary>
    /// The inspection server's calls: GET requestHandler.ashx?ty={op}&amp;id={arg}, JSON replies.
    /// A failing HTTP status throws, with the status in the message.
    /// </summary>
    public class EqCheckService : IEqCheckService
    {
        readonly HttpClient client = new();

        async Task<T> GetAsync<T>(string ty, string id, string more = "")
        {
            // Only ty and id are escaped here, and more is appended as given, so callers escape
            // their own extra values. Example: Login("a b", "x&y") gives
            // ...?ty=login&id=a%20b&pwd=x%26y.
            string url = $"http://{UserLoginInfo.ServerIP}/handler/requestHandler.ashx?ty={Uri.EscapeDataString(ty)}&id={Uri.EscapeDataString(id)}{more}";
            using var response = await client.GetAsync(url);
            response.EnsureSuccessStatusCode();
            return JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync())!;
        }

        public Task<UserLoginCallback> Login(string userName, string userPwd) =>
            GetAsync<UserLoginCallback>("login", userName, "&pwd=" + Uri.EscapeDataString(userPwd));

        public Task<EqInfo> getEqInfo(string objId) => GetAsync<EqInfo>("eqInfo", objId);

        public Task<EqData[]> getEqDataList(string ty) => GetAsync<EqData[]>("eqData", ty);

        public Task<EqCheckData[]> getEqCheckList(string eqId) => GetAsync<EqCheckData[]>("eqCheck", eqId);

        /// <summary>
        /// The province list takes no argument, so "-" fills the id slot.
        /// </summary>
        public Task<ProvList[]> getProvList() => GetAsync<ProvList[]>("prov", "-");

        public Task<DefectDescList[]> getTSList(string eqId) => GetAsync<DefectDescList[]>("ts", eqId);
    }
}
