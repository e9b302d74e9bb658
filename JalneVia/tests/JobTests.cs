/*
 * Drives each user job end to end against the app and its in-process server. Tests type into
 * entries, click buttons, activate toolbar items, select list rows and feed QR frames to the
 * scanner. They then check pages, bound view models, recorded toasts and UserLoginInfo. The
 * helpers at the end chain: OpenList logs in and waits for the list, OpenDetail selects an
 * equipment, OpenCheck then selects one of its check items. Scan and OpenWebPage reach BarcodePage
 * and WebViewPage. Accounts, IDs, names and statuses come from what the server answers.
 */
using System.Reflection;
using Android.Content;
using EqCheckLib;
using EqCheckLib.BLL;
using EqCheckLib.ViewModels;
using JalneVia.Views;
using Xunit;
using ZXing;
using ZXing.Net.Maui.Controls;
using static JalneVia.Tests.AppHarness;

namespace JalneVia.Tests;

/// <summary>One test a job (PROJECT.md), through the app as the host brings it up.</summary>
public class JobTests
{
    // Which one depends on this machine's network (WiFi while an interface other than loopback is up).
    static readonly string[] NetworkToasts = { "Toast: 当前网络为Wifi连接", "Toast: 当前网络为移动数据", "Toast: 网络未连接，请检查网络！" };

    [Fact]
    public async Task Job01_StartShowsSplashThenLoginWithNetworkToastAndBadge()
    {
        await using var app = await AppHarness.StartAsync();

        // The first page to appear, recorded since Launch subscribed to PageAppearing, is the
        // splash.
        Assert.IsType<SplashPage>(app.Shown[0]);
        // Exactly one of the three network toasts is printed on start, whichever fits the machine.
        Assert.Single(Lines, NetworkToasts.Contains);
        // The startup badge notification carries the count 5.
        Assert.Contains(Lines, l => l.StartsWith("Notification") && l.EndsWith("badge 5"));
        Assert.IsType<JalneVia.Services.EqCheckService>(UserLoginInfo.eqCheckService);
        await WaitForPage<LoginPage>();
    }

    [Fact]
    public async Task Job02_LogInSavesTheSettingsAndOpensTheEquipmentList()
    {
        await using var app = await AppHarness.StartAsync();
        // With remember off, the password is not kept, so UserPwd reads as an empty string
        // afterwards.
        await app.LogIn("zhangsan", "zs123456", remember: false);

        await WaitForPage<ItemsPage>();
        Assert.True(UserLoginInfo.IsLogin);
        Assert.Equal(app.ServerAddress, UserLoginInfo.ServerIP);
        Assert.Equal("zhangsan", UserLoginInfo.UserName);
        Assert.Equal("U1001", UserLoginInfo.UserID);
        // LoginID comes from the server, so only its length of 32 characters is checked.
        Assert.Equal(32, UserLoginInfo.LoginID.Length);
        Assert.Equal("", UserLoginInfo.UserPwd);
    }

    [Fact]
    public async Task Job03_TheNextStartShowsTheRememberedLoginAndItPasses()
    {
        await using var first = await AppHarness.StartAsync();
        await first.LogIn("lisi", "ls654321");
        await WaitForPage<ItemsPage>();

        // The second harness copies the first one's preferences and takes over its server. Launch
        // resets the statics, so the fields below can only come from the saved settings, with the
        // password decrypted by LoginPageViewModel.
        await using var second = await AppHarness.StartAsync(first);
        var page = await WaitForPage<LoginPage>();
        // The address equals the first harness's, because the server is handed over and not
        // restarted.
        Assert.Equal(second.ServerAddress, Find<Entry>(page, "IpAddr").Text);
        Assert.Equal("lisi", Find<Entry>(page, "userName").Text);
        Assert.Equal("ls654321", Find<Entry>(page, "userPwd").Text);

        Click(page, "submitButton");
        await WaitForPage<ItemsPage>();
        // U1002 is the ID returned for lisi, which shows that the remembered, decrypted password
        // is accepted.
        Assert.Equal("U1002", UserLoginInfo.UserID);
    }

    [Fact]
    public async Task Job04_TheEquipmentListLoadsTheTypeOfItsTab()
    {
        await using var app = await AppHarness.StartAsync();
        var (page, model) = await OpenList(app);

        // The list opens on the 待点检 tab, with its items in server order. The overlay stays hidden
        // because the list is not empty.
        Assert.Equal("待点检", page.Title);
        Assert.Equal(new[] { "EQ-1001", "EQ-1002" }, model.Items.Select(i => i.EqID));
        Assert.False(Find<ContentView>(page, "overlay").IsVisible);
    }

    [Fact]
    public async Task Job05_TheDetailShowsTheSelectedEquipmentAndItsCheckItems()
    {
        await using var app = await AppHarness.StartAsync();
        var detail = await OpenDetail(app, "EQ-1001");

        Assert.Equal("EQ-1001", Find<Label>(detail, "EqId").Text);
        Assert.Equal("空气压缩机", Find<Label>(detail, "EqName").Text);
        Assert.Equal("A线", Find<Label>(detail, "EqLineId").Text);
        Assert.Equal("2", Find<Label>(detail, "EqLeftDays").Text);
        // The check items load after the page appears, so the test waits for both rows before
        // comparing GuidIDs.
        var checks = (EqCheckViewModel)detail.BindingContext;
        await WaitFor(() => checks.Items.Count == 2, "the check items");
        Assert.Equal(new[] { "C-0001", "C-0002" }, checks.Items.Select(i => i.GuidID));

        // A detail page built straight from an ID, outside navigation, shows that ID both in the
        // EqId label and as its title.
        var byId = new ItemDetailPage("EQ-1002");
        Assert.Equal("EQ-1002", Find<Label>(byId, "EqId").Text);
        Assert.Equal("EQ-1002", byId.Title);
    }

    [Fact]
    public async Task Job06_CheckingAnItemUploadsItsResultAndMarksIt()
    {
        await using var app = await AppHarness.StartAsync();
        var page = await OpenCheck(app, "EQ-1001", "C-0001");

        Assert.Equal("EQ-1001", Find<Label>(page, "EqID").Text);
        Assert.Equal("油位检查", Find<Label>(page, "EqName").Text);
        Assert.Equal("每周", Find<Label>(page, "EqPeriod").Text);
        Assert.Equal("油位应在上下刻度之间", Find<Label>(page, "EqDesc").Text);
        Assert.True(Find<Button>(page, "submitButton").IsEnabled);

        await Task.Delay(400); // the page takes the switch's first toggle, its own, for 300 ms
        // The page holds exactly one Switch. Turning it off is what switches the checkResult label
        // to FAIL.
        var toggle = page.GetVisualTreeDescendants().OfType<Switch>().Single();
        toggle.IsToggled = false;
        await WaitFor(() => Find<Label>(page, "checkResult").Text == "FAIL", "FAIL");
        Find<Entry>(page, "remarkEntry").Text = "油位偏低";

        // The camera's photo can't be taken here (Permissions and MediaPicker have no platform):
        // the upload starts from the step after it, with a photo file.
        string photo = Path.Combine(app.DataDir, "photo.jpg");
        File.WriteAllBytes(photo, new byte[] { 0xFF, 0xD8, 0xFF, 0xD9 });
        // Runs the upload step with the item's GuidID, the file path, and the result and remark
        // the page shows. The reply reports PASS for the upload even though the result sent is
        // FAIL.
        var callback = await page.viewModel.PhotoSaveCommand(page.viewModel.Item.GuidID, photo, Find<Label>(page, "checkResult").Text, Find<Entry>(page, "remarkEntry").Text);

        Assert.Equal("PASS", callback.result);
        // Reading the list back from the server shows that the upload marked C-0001 as 已点检.
        var items = await UserLoginInfo.eqCheckService.getEqCheckList("EQ-1001");
        Assert.Equal("已点检", items.Single(i => i.GuidID == "C-0001").Status);
    }

    [Fact]
    public async Task Job07_AScannedEquipmentIdOpensItsCheckListAndAnAddressItsWebPage()
    {
        await using var app = await AppHarness.StartAsync();
        await app.LogIn("zhangsan", "zs123456");
        var items = await WaitForPage<ItemsPage>();

        // A scanned equipment ID opens EqCheckListPage titled with that ID, and EQ-1002 has one
        // check item.
        await Scan(items, "EQ-1002");
        var list = await WaitForPage<EqCheckListPage>();
        Assert.Equal("EQ-1002", list.Title);
        var checks = (EqCheckViewModel)list.BindingContext;
        await WaitFor(() => checks.Items.Count == 1, "the check list");
        Assert.Equal("吸嘴清洁", checks.Items[0].Name);

        // The page returns to the list before the second scan. CurrentPage updates after the pop,
        // hence the wait.
        await items.Navigation.PopAsync();
        await WaitFor(() => CurrentPage == items, "the list");
        // A scanned http address opens WebViewPage titled 扫描链接, with that exact address as its
        // source.
        await Scan(items, $"http://{app.ServerAddress}/shop");
        var web = await WaitForPage<WebViewPage>();
        Assert.Equal("扫描链接", web.Title);
        Assert.Equal($"http://{app.ServerAddress}/shop", ((UrlWebViewSource)Find<WebView>(web, "webView1").Source).Url);
    }

    [Fact]
    public async Task Job08_TheWebPageShowsLoadingUntilNavigatedGoesBackAndForwardAndAsksForTheLocationOnce()
    {
        await using var app = await AppHarness.StartAsync();
        var (page, view, web) = await OpenWebPage(app);
        string first = $"http://{app.ServerAddress}/shop", link = $"http://{app.ServerAddress}/handler/requestHandler.ashx?ty=prov";
        var loaded = new List<string>();
        // Subscribed after the first page has loaded, so only later navigations are recorded.
        // Follow(link), back and forward give [link, first, link].
        view.Navigated += (_, e) => loaded.Add(e.Url);
        Assert.Same(web, Activity.GetCurrentWebView());
        // The page's permission check ends in its own error here (no platform): it is what the toast says.
        await WaitFor(() => Lines.Any(l => l.StartsWith("Toast: This functionality is not implemented")), "the permission toast");

        await web.Follow(link);
        // ToolbarItems[0] goes back and [1] goes forward. Each wait needs both the event count and
        // CanGoForward to match.
        Activate(page.ToolbarItems[0]);
        await WaitFor(() => loaded.Count == 2 && view.CanGoForward, "going back");
        Activate(page.ToolbarItems[1]);
        await WaitFor(() => loaded.Count == 3 && !view.CanGoForward, "going forward");
        Assert.Equal(new[] { link, first, link }, loaded);
        // A third forward press, with nothing ahead, does not navigate; it prints 没有缓存页面了.
        Activate(page.ToolbarItems[1]);
        Assert.True(Printed("Toast: 没有缓存页面了."));

        Assert.False(UserLoginInfo.IsGetLocation);
        // Two visits to marketingList set IsGetLocation. The single 发生错误 toast shows the location
        // lookup ran only once.
        for (int i = 0; i < 2; i++)
            await web.Follow($"http://{app.ServerAddress}/marketingList");
        Assert.True(UserLoginInfo.IsGetLocation);
        // The lookup itself ends in its own catch here (no location platform): one toast of it.
        await WaitFor(() => Lines.Any(l => l.StartsWith("Toast: 发生错误")), "the location toast");
        Assert.Single(Lines, l => l.StartsWith("Toast: 发生错误"));
    }

    [Fact]
    public async Task Job09_BackKeyDefaultsOnLoginWarnsElsewhereAndGoesBackInAWebPage()
    {
        // This harness is not disposed. Its server passes to the next harness, and disposing that
        // one stops it.
        var login = await AppHarness.StartAsync();
        // On LoginPage, Back is handled by finishing the activity, with no exit warning.
        Assert.True(Back());
        Assert.True(Activity.IsFinishing);
        Assert.DoesNotContain("Toast: 再按一次退出点检系统", Lines);

        await using var app = await AppHarness.StartAsync(login);
        var (page, view, web) = await OpenWebPage(app);
        await web.Follow($"http://{app.ServerAddress}/handler/requestHandler.ashx?ty=prov");
        // In a web page with history, Back goes back inside the page (CanGoForward turns true) and
        // gives no exit warning.
        Assert.True(Back());
        await WaitFor(() => view.CanGoForward, "going back");
        Assert.DoesNotContain("Toast: 再按一次退出点检系统", Lines);

        // With no web history left, Back returns to ItemsPage and shows the exit warning.
        Assert.True(Back());
        await WaitForPage<ItemsPage>();
        Assert.True(Printed("Toast: 再按一次退出点检系统"));
        // A second press within 2 s logs out and ends the process: not pressed here.
    }

    [Fact]
    public async Task Job10_BootStartsMainActivity()
    {
        await using var app = await AppHarness.StartAsync();
        var first = Activity;

        // The boot broadcast starts a new MainActivity, which becomes Activity, with only the
        // NewTask flag on its intent.
        new BootReceiver().OnReceive(Android.App.Application.Context, new Intent(Intent.ActionBootCompleted));

        Assert.NotSame(first, Activity);
        Assert.Equal(ActivityFlags.NewTask, Activity.Intent!.Flags);
        // The new activity prints its network toast again. Lines was cleared only at Launch, so it
        // holds both toasts.
        Assert.Equal(2, Lines.Count(NetworkToasts.Contains));
    }

    /// <summary>Logs in and waits for the equipment list's two seeded items.</summary>
    internal static async Task<(ItemsPage, EqDataViewModel)> OpenList(AppHarness app)
    {
        await app.LogIn("zhangsan", "zs123456");
        var items = await WaitForPage<ItemsPage>();
        var model = (EqDataViewModel)items.BindingContext;
        await WaitFor(() => model.Items.Count == 2, "the list");
        return (items, model);
    }

    static async Task<ItemDetailPage> OpenDetail(AppHarness app, string eqId)
    {
        var (items, model) = await OpenList(app);
        // Setting SelectedItem raises the same selection a tap would, which opens the detail page.
        Find<ListView>(items, "ItemsListView").SelectedItem = model.Items.Single(i => i.EqID == eqId);
        return await WaitForPage<ItemDetailPage>();
    }

    internal static async Task<EqCheckPage> OpenCheck(AppHarness app, string eqId, string guidId)
    {
        var detail = await OpenDetail(app, eqId);
        var checks = (EqCheckViewModel)detail.BindingContext;
        await WaitFor(() => checks.Items.Count > 0, "the check items");
        Find<ListView>(detail, "ItemsListView").SelectedItem = checks.Items.Single(i => i.GuidID == guidId);
        return await WaitForPage<EqCheckPage>();
    }

    /// <summary>Scans an address the server answers with 404 and waits for the web page to hide its loading overlay.</summary>
    static async Task<(WebViewPage, WebView, Android.Webkit.WebView)> OpenWebPage(AppHarness app)
    {
        await app.LogIn("zhangsan", "zs123456");
        var items = await WaitForPage<ItemsPage>();
        await Scan(items, $"http://{app.ServerAddress}/shop");
        var page = await WaitForPage<WebViewPage>();
        // The page counts as loaded once its overlay is hidden, even though the server answers
        // 404.
        await WaitFor(() => !Find<ContentView>(page, "overlay").IsVisible, "the page to load");
        var view = Find<WebView>(page, "webView1");
        return (page, view, Android.Webkit.WebView.Of(view)!);
    }

    /// <summary>Opens the scanner from the list's toolbar and shows its camera a QR code of text.</summary>
    static async Task Scan(ItemsPage items, string text)
    {
        Activate(items.ToolbarItems[0]);
        var scanner = await WaitForPage<BarcodePage>();
        // ZXing draws text as a 240×240 QR pixel buffer. The scanner view decodes that frame and
        // raises BarcodesDetected, so BarcodePage stores the value in callback and pops back.
        var qr = new BarcodeWriterPixelData { Format = BarcodeFormat.QR_CODE, Options = { Width = 240, Height = 240 } }.Write(text);
        Find<CameraBarcodeReaderView>(scanner, "barcodeReader").OnFrame(qr.Pixels, qr.Width, qr.Height);
    }

    /// <summary>
    /// Activate runs the item's Clicked and Command, as a tap on the toolbar would.
    /// </summary>
    static void Activate(ToolbarItem item) => ((IMenuItemController)item).Activate();
}
