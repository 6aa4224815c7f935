using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Controls;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Views
{
    public partial class ChargenPage : ContentPage
    {
    }
}
