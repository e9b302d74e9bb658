/*
 * Covers the refusals and edge cases behind the jobs: login validation and a rejected password, an
 * empty list and its reload, opening the list without logging in, and an item already checked.
 * Each test starts a fresh app and server. The results are read from recorded toasts, page state
 * and UserLoginInfo.
 */
using System.Reflection;
using EqCheckLib;
using EqCheckLib.Services;
using EqCheckLib.ViewModels;
using JalneVia.Views;
using Xunit;
using static JalneVia.Tests.AppHarness;

namespace JalneVia.Tests;

/// <summary>The rules and error paths the jobs rest on.</summary>
public class RuleTests
{
    [Fact]
    public async Task LoginRefusesAnEmptyAccountAnEmptyPasswordAndAWrongPassword()
    {
        await using var app = await AppHarness.StartAsync();

        // All three attempts use the same page. Each waits for its own toast, because LogIn only
        // clicks.
        var page = await app.LogIn("", "zs123456");
        await WaitFor(() => Printed("Toast: 账号不可为空"), "the empty account toast");
        await app.LogIn("zhangsan", "");
        await WaitFor(() => Printed("Toast: 密码不可为空"), "the empty password toast");
        await app.LogIn("zhangsan", "wrong");
        await WaitFor(() => Printed("Toast: 密码错误"), "the server's message");

        // No attempt succeeded: the login flag stays false and the page never changed.
        Assert.False(UserLoginInfo.IsLogin);
        Assert.Same(page, CurrentPage);
    }

    [Fact]
    public async Task AnEmptyListShowsTheEmptyOverlayAndTappingItsImageReloads()
    {
        await using var app = await AppHarness.StartAsync();
        var (page, model) = await JobTests.OpenList(app);
        var store = new EqListCenter();
        // Deleting both items, each reported true, leaves the next refresh with nothing to load.
        Assert.True(await store.DeleteItemAsync("EQ-1001"));
        Assert.True(await store.DeleteItemAsync("EQ-1002"));

        ((IListViewController)Find<ListView>(page, "ItemsListView")).SendRefreshing();
        var overlay = Find<ContentView>(page, "overlay");
        await WaitFor(() => overlay.IsVisible && !model.IsBusy, "the empty overlay");
        Assert.Empty(model.Items);
        // The empty refresh prints 未查询到数据 exactly once.
        Assert.Single(Lines, l => l == "Toast: 未查询到数据.");

        var image = overlay.GetVisualTreeDescendants().OfType<Image>().Single();
        // SendTapped is not public, so reflection calls it with the image as the sender. The
        // reload it starts prints the toast a second time.
        typeof(TapGestureRecognizer).GetMethod("SendTapped", BindingFlags.Instance | BindingFlags.NonPublic)!
            .Invoke(image.GestureRecognizers.OfType<TapGestureRecognizer>().Single(), new object?[] { image, null });
        await WaitFor(() => Lines.Count(l => l == "Toast: 未查询到数据.") == 2, "the reload");
    }

    [Fact]
    public async Task TheListAsksToLogInFirst()
    {
        await using var app = await AppHarness.StartAsync();

        // The list opens by its route while no one is logged in.
        await CurrentShell.GoToAsync(ItemsPage.pageName);
        var page = await WaitForPage<ItemsPage>();

        await WaitFor(() => Printed("Toast: 请先登录."), "the toast");
        Assert.True(Find<ContentView>(page, "overlay").IsVisible);
    }

    [Fact]
    public async Task AnItemAlreadyCheckedCannotBeSubmitted()
    {
        await using var app = await AppHarness.StartAsync();
        var page = await JobTests.OpenCheck(app, "EQ-1001", "C-0002");

        var submit = Find<Button>(page, "submitButton");
        // C-0002 is already checked, so the submit button is disabled and its text says so.
        Assert.False(submit.IsEnabled);
        Assert.Equal("已点检，无需重复点检", submit.Text);
    }
}
