using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers;
using Rg.Plugins.Popup.Contracts;
using Rg.Plugins.Popup.Extensions;
using System.Diagnostics.CodeAnalysis;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    /// <summary>
    /// Page for multi-selection in the Artikel list
    /// </summary>
    [SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "XAML")]
    public partial class ArtikelMultiSelectPage : ContentPage
    {
    }
}
