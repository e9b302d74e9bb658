/*
 * Shows the checks for one equipment id, reloads them whenever the page appears, and opens a
 * detail page for a tapped entry.
 */
using EqCheckLib.BLL;
using EqCheckLib.ViewModels;

namespace JalneVia.Views;

public partial class EqCheckListPage : ContentPage
{
	EqCheckViewModel eqCheckList;
	public EqCheckListPage(string eqId)
	{
		InitializeComponent();

		BindingContext = eqCheckList = new EqCheckViewModel(eqId);
		Title = eqId;
	}

	async void OnItemSelected(object sender, SelectedItemChangedEventArgs args)
	{
		var item = args.SelectedItem as EqCheckData;
		// Clearing the selection below raises this event again with null, which returns here.
		if (item == null)
			return;

		await Navigation.PushAsync(new EqCheckPage(new EqCheckDetailViewModel(item)));

		// Manually deselect item.
		ItemsListView.SelectedItem = null;
	}

	protected override void OnAppearing()
	{
		base.OnAppearing();

		eqCheckList.LoadItemsCommand.Execute(null);
	}

    /// <summary>
    /// Both menu handlers only display an alert.
    /// </summary>
    private void MenuItem_Clicked(object sender, EventArgs e)
    {
        this.DisplayAlert("提示", "取消事件", "确定");
    }

    private void MenuItem_Clicked_1(object sender, EventArgs e)
    {
        this.DisplayAlert("提示", "删除事件", "确定");
    }
}
