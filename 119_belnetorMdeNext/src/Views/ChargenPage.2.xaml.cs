using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Extensions;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ChargenPage : ContentPage
    {
    }
}
