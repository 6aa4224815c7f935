using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.DependencyInjection;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    { }
}
