using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.ViewModels;


namespace belnetor.Mde.Next.Views;


public partial class SeriennummerPage : ContentPage
{}
