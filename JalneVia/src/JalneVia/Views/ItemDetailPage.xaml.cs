/*
 * Shows one piece of equipment's header fields and a list of its check records, with the page
 * bound to an EqCheckViewModel for that equipment ID. Each constructor fills the labels and the
 * binding context, the list loads every time the page appears, and picking a record opens its
 * detail page.
 */
using EqCheckLib.ViewModels;
using Microsoft.Maui.Controls;
using System;

namespace JalneVia.Views
{
    public partial class ItemDetailPage : ContentPage
    {
        /// <summary>
        /// Kept so OnAppearing can reload the same view model that was set as BindingContext.
        /// </summary>
        EqCheckViewModel eqCheckList;

        public ItemDetailPage(EqDataDetailViewModel eqData)
        {
            InitializeComponent();

            BindingContext = (eqCheckList = new EqCheckViewModel(eqData.Item.EqID));
            EqId.Text = eqData.Item.EqID;
            EqName.Text = eqData.Item.Name;
            EqLineId.Text = eqData.Item.LineID;
            EqLeftDays.Text = eqData.Item.LeftDays.ToString();
        }
        public ItemDetailPage(string eqId)
        {
            InitializeComponent();
            // The detail view model wraps a new EqData with only EqID set, and the labels read
            // from it.
            var eqData = new EqDataDetailViewModel(new EqCheckLib.BLL.EqData { EqID = eqId });
            BindingContext = eqCheckList = new EqCheckViewModel(eqId);
            Title = eqId;
            EqId.Text = eqData.Item.EqID;
            EqName.Text = eqData.Item.Name;
            EqLineId.Text = eqData.Item.LineID;
            EqLeftDays.Text = eqData.Item.LeftDays.ToString();
        }

        async void OnItemSelected(object sender, SelectedItemChangedEventArgs args)
        {
            // A null selection, raised when the code clears the selection below, returns early
            // here.
            var item = args.SelectedItem as EqCheckLib.BLL.EqCheckData;
            if (item == null)
                return;

            await Navigation.PushAsync(new EqCheckPage(new EqCheckDetailViewModel(item)));

            // Manually deselect item.
            ItemsListView.SelectedItem = null;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // This runs on every appearance, including the return from EqCheckPage, so the list is
            // reloaded then.
            eqCheckList.LoadItemsCommand.Execute(null);
        }

        private void MenuItem_Clicked(object sender, EventArgs e)
        {
            // This shows an alert without awaiting it and changes no data.
            DisplayAlert("提示", "取消事件", "确定");
        }

        private void MenuItem_Clicked_1(object sender, EventArgs e)
        {
            DisplayAlert("提示", "删除事件", "确定");
        }
    }
}
