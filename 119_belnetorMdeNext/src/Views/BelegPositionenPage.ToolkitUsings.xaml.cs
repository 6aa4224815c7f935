using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.ViewModels;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
    }
}
