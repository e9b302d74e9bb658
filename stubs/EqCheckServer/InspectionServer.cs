// Stand-in for the inspection server, which can't be had here: the requests the app sends to
// /handler/requestHandler.ashx (login, eqInfo, eqData, eqCheck, prov, ts, and EqListCenter's add,
// query, update, delete) and /handler/uploadHandler.ashx (a check's photo). It is seeded from
// seed.json beside it and keeps its store in memory; every reply is computed from that store.
using EqCheckLib;
using EqCheckLib.BLL;
using EqCheckLib.BLL.TS;
using Newtonsoft.Json;

namespace EqCheckServer
{
    public class Equipment
    {
        public string Type { get; set; } = "";
        public EqData Data { get; set; } = new();
        public List<EqCheckData> Checks { get; set; } = new();
    }

    public record CheckResult(string Status, string Remark, byte[] Photo);

    public class Store
    {
        public List<User> Users { get; set; } = new();
        public List<Equipment> Equipment { get; set; } = new();
        public List<ProvList> Provinces { get; set; } = new();
        public List<DefectDescList> Defects { get; set; } = new();

        /// <summary>The uploaded results, by check item GuidID.</summary>
        [JsonIgnore] public Dictionary<string, CheckResult> Results { get; } = new();

        public record User(string UserName, string Password, string UserID);
    }

    public static class InspectionServer
    {
        public const string Checked = "已点检";

        /// <summary>Builds the server on 127.0.0.1:5080 unless --urls says otherwise.</summary>
        public static WebApplication Build(string[] args)
        {
            var builder = WebApplication.CreateBuilder(args);
            if (string.IsNullOrEmpty(builder.Configuration["urls"]))
                builder.WebHost.UseUrls("http://127.0.0.1:5080");
            builder.Logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning);
            var app = builder.Build();

            var store = JsonConvert.DeserializeObject<Store>(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "seed.json")))!;
            app.MapMethods("/handler/requestHandler.ashx", new[] { "GET", "POST", "DELETE" }, (HttpRequest request) => Request(store, request));
            app.MapPost("/handler/uploadHandler.ashx", (HttpRequest request) => Upload(store, request));
            return app;
        }

        static IResult Json(object? value) => Results.Text(JsonConvert.SerializeObject(value), "application/json");

        static async Task<IResult> Request(Store store, HttpRequest request)
        {
            string ty = request.Query["ty"].ToString();
            string id = request.Query["id"].ToString();
            lock (store)
            {
                switch (ty)
                {
                    case "login":
                        return Json(Login(store, id, request.Query["pwd"].ToString()));
                    case "eqInfo":
                        var eq = store.Equipment.FirstOrDefault(e => e.Data.EqID == id);
                        return Json(eq == null ? null : new EqInfo { ID = eq.Data.EqID, Name = eq.Data.Name });
                    case "eqData":
                        return Json(store.Equipment.Where(e => e.Type == id).Select(e => e.Data).ToArray());
                    case "eqCheck":
                        return Json(store.Equipment.Where(e => e.Data.EqID == id).SelectMany(e => e.Checks).ToArray());
                    case "prov":
                        return Json(store.Provinces);
                    case "ts":
                        return Json(store.Defects.Where(d => d.EqID == id).ToArray());
                    case "query":
                        int size = int.Parse(request.Query["pageSize"].ToString()), page = int.Parse(request.Query["pageCount"].ToString());
                        return Json(store.Equipment.Skip((page - 1) * size).Take(size).Select(e => ToEqList(e.Data)).ToArray());
                    case "delete":
                        return Json(store.Equipment.RemoveAll(e => e.Data.EqID == id) > 0);
                }
            }
            if (ty is "add" or "update")
            {
                var item = JsonConvert.DeserializeObject<EqList>(await new StreamReader(request.Body).ReadToEndAsync());
                if (item?.EqID == null)
                    return Json(false);
                lock (store)
                {
                    var existing = store.Equipment.FirstOrDefault(e => e.Data.EqID == item.EqID);
                    if (ty == "add" && existing == null)
                        store.Equipment.Add(new Equipment { Data = FromEqList(item, new EqData()) });
                    else if (ty == "update" && existing != null)
                        FromEqList(item, existing.Data);
                    else
                        return Json(false);
                    return Json(true);
                }
            }
            return Results.BadRequest($"unknown ty '{ty}'");
        }

        static UserLoginCallback Login(Store store, string userName, string encryptedPwd)
        {
            var user = store.Users.FirstOrDefault(u => u.UserName == userName);
            if (user == null)
                return new UserLoginCallback { Status = "FAIL", Message = $"用户 {userName} 不存在" };
            string password;
            try { password = new Simple3Des("to").DecryptData(encryptedPwd); }
            catch (Exception) { password = ""; }
            if (password != user.Password)
                return new UserLoginCallback { Status = "FAIL", Message = "密码错误" };
            return new UserLoginCallback { Status = "PASS", UserID = user.UserID, LoginID = Guid.NewGuid().ToString("N") };
        }

        static EqList ToEqList(EqData d) => new()
        {
            GuidID = d.GuidID, EqID = d.EqID, Name = d.Name, LineID = d.LineID, LeftDays = d.LeftDays, Period = d.PeriodLen, Percent = d.Percent,
        };

        static EqData FromEqList(EqList item, EqData d)
        {
            d.GuidID = item.GuidID; d.EqID = item.EqID; d.Name = item.Name; d.LineID = item.LineID;
            d.LeftDays = item.LeftDays; d.PeriodLen = item.Period; d.Percent = item.Percent;
            return d;
        }

        /// <summary>opt=check: keeps the result and photo on the check item eqId and marks it 已点检.</summary>
        static async Task<IResult> Upload(Store store, HttpRequest request)
        {
            string eqId = request.Query["eqId"].ToString();
            if (request.Query["opt"] != "check")
                return Results.BadRequest($"unknown opt '{request.Query["opt"]}'");
            var file = request.HasFormContentType ? (await request.ReadFormAsync()).Files["file"] : null;
            lock (store)
            {
                var check = store.Equipment.SelectMany(e => e.Checks).FirstOrDefault(c => c.GuidID == eqId);
                if (check == null)
                    return Json(new UploadCallback { result = "FAIL", desc = $"点检项目 {eqId} 不存在" });
                if (file == null || file.Length == 0)
                    return Json(new UploadCallback { result = "FAIL", desc = "未收到图片文件" });
                using var photo = new MemoryStream();
                file.CopyTo(photo);
                store.Results[eqId] = new CheckResult(request.Query["status"].ToString(), request.Query["DESC"].ToString(), photo.ToArray());
                check.Status = Checked;
                check.TextColor = "Green";
                return Json(new UploadCallback { result = "PASS", desc = "点检完成" });
            }
        }
    }
}
