using System;
using System.Windows.Input;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    /// <summary>What SearchableSelectItemPage needs of its view model.</summary>
    public interface ISelectItemBaseViewModel
    {
        Action<object> SubmitItem { get; set; }
        ICommand RefreshCommand { get; set; }
        ICommand SubmitCanceledCommand { get; set; }
        DataTemplate ItemTemplate { get; set; }
    }

    /// <summary>What ListViewWithFilterPage needs of its view model.</summary>
    public interface IListViewWithFilterViewModel
    {
        DataTemplate ItemTemplate { get; set; }
        bool ShowSearchFilter { get; }
        string Filter { get; set; }
    }
}
