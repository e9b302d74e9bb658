/*
 * Lists EqData items in a view model built from the hosting shell section's title, and opens a
 * detail page when one is selected. The toolbar scan button pushes BarcodePage, which hands its
 * result back through the static BarcodePage.callback. OnAppearing reads and clears that result: a
 * URL opens in a web view, and any other text is routed by scanType. OnAppearing also reloads the
 * list when it is empty or when UserLoginInfo.IsRefreshed is set.
 */
using System;
using System.Threading.Tasks;
using Microsoft.Maui.Controls;
using Microsoft.Maui.Graphics;



using EqCheckLib.BLL;
using JalneVia.Helpers;
using Microsoft.Maui.Controls.PlatformConfiguration;
using Microsoft.Maui.Layouts;
using EqCheckLib;
using EqCheckLib.ViewModels;
using JalneVia.ViewModels;

namespace JalneVia.Views
{
    public partial class ItemsPage : ContentPage
    {
        /// <summary>
        /// Static, so it is shared by every instance and holds the route of the most recently
        /// constructed page.
        /// </summary>
        public static string pageName = "//PanDian/PanDian_01/ItemsPage1";
        private EqDataViewModel viewModel;

        /// <summary>
        /// Decides what OnAppearing does with a scan result that is not a URL: "check" opens
        /// EqCheckListPage, "ts" does nothing, and any other value shows a toast.
        /// </summary>
        private string scanType = "check";

        private string ty = "待点检";

        public ItemsPage()
        {
            InitializeComponent();
            // Replaces the default with the current shell section's title before the view model
            // receives it.
            ty = Shell.Current.CurrentItem.CurrentItem.Title;
            BindingContext = viewModel = new EqDataViewModel(ty);

            // Joins the routes of the shell item, its section and its content; routes A, B and C
            // give "//A/B/C".
            pageName = $"//{Shell.Current.CurrentItem.Route}/{Shell.Current.CurrentItem.CurrentItem.Route}/{Shell.Current.CurrentItem.CurrentItem.CurrentItem.Route}";
            ToolbarItem item = new ToolbarItem
            {
                Text = "",
                IconImageSource = "qr_code.png",
            };

            // The button shows only the icon, because its text is empty.
            item.Clicked += Scan_Clicked;
            ToolbarItems.Add(item);
        }


        async void Scan_Clicked(object sender, EventArgs e)
        {
            // BarcodePage leaves its result in BarcodePage.callback, which this page handles in
            // OnAppearing when it shows again.
            await Navigation.PushAsync(new BarcodePage());
        }

        async void OnItemSelected(object sender, SelectedItemChangedEventArgs args)
        {
            try
            {
                // Clearing the selection in finally raises this handler again with a null item,
                // and this check returns early for it.
                if (args.SelectedItem is not EqData item)
                    return;

                await Navigation.PushAsync(new ItemDetailPage(new EqDataDetailViewModel(item)));
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            finally
            {
                //取消元素选中
                ItemsListView.SelectedItem = null;
            }
        }

        private void MyListView_ItemTapped(object sender, ItemTappedEventArgs e)
        {
            if (e.Item == null)
            {
                return;
            }

            var list = (ListView)sender;
            foreach (var item in list.ItemsSource)
            {
                if (list.ItemTemplate.CreateContent(item, list) is View cell)
                {
                    cell.BackgroundColor = Color.FromHex("#FFFFFF");
                }
            }

            if (list.ItemTemplate.CreateContent(e.Item, list) is View currentCell)
            {
                currentCell.BackgroundColor = Color.FromHex("#FFFFFF");
            }
            list.SelectedItem = null;
        }  //防止单元格点击后发生颜色变化

        protected override async void OnAppearing()
        {
            base.OnAppearing();

            await Task.Delay(TimeSpan.FromSeconds(0.2));

            // Resetting the flag before loading means one refresh request triggers only one
            // reload.
            if (viewModel.Items.Count == 0 || UserLoginInfo.IsRefreshed)   //如果未加载过，则加载
            {
                UserLoginInfo.IsRefreshed = false;
                viewModel.LoadItemsCommand.Execute(null);
            }


            if (!string.IsNullOrEmpty(BarcodePage.callback))
            {
                // The callback is copied and then cleared, so a scan result is handled on only one
                // appearance.
                string callback = BarcodePage.callback;
                BarcodePage.callback = string.Empty;

                await Task.Delay(500);

                // A URL is checked before scanType, so links open in the web view whatever the
                // scan type is.
                if (ToolsClass.IsUrl(callback))
                {
                    MsgToast.Short($"正在开启您扫描的链接。");
                    await Navigation.PushAsync(new WebViewPage(callback, "扫描链接"));
                    return;
                }


                switch (scanType)
                {
                    case "ts":
                        break;
                    case "check":

                        await Navigation.PushAsync(new EqCheckListPage(callback));


                        break;
                    default:
                        MsgToast.Short("未知的扫描类型");
                        break;
                }
            }
        }

        private async void OnDeleteSwipeItemInvoked(object sender, EventArgs e)
        {
            await DisplayAlert("SwipeView", "Delete invoked.", "OK");
        }

        private async void OnFavoriteSwipeItemInvoked(object sender, EventArgs e)
        {
            await Navigation.PushAsync(new WebViewPage("https://www.baidu.com", "扫描链接"));
            await DisplayAlert("SwipeView", "Favorite invoked.", "OK");
        }

        async void Refresh_Tapped(object sender, EventArgs e)
        {
            if (sender is Image img)
            {
                // 开始旋转动画
                await img.RotateTo(360, 500);
                // RotateTo animates to an absolute angle, so without resetting to 0 a second tap
                // would already be at 360 and would not spin.
                img.Rotation = 0;

                viewModel.LoadItemsCommand.Execute(null);
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
        }


        private void MenuItem_Clicked(object sender, EventArgs e)
        {
            // DisplayAlert is not awaited, so the handler returns while the alert is still open.
            DisplayAlert("提示", "取消事件", "确定");
        }

        private void MenuItem_Clicked_1(object sender, EventArgs e)
        {
            DisplayAlert("提示", "删除事件", "确定");
        }
    }
}
