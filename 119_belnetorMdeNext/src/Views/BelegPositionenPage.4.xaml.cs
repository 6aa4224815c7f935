using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
    }
}
