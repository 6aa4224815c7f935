/*
 * A Xamarin.Forms page that takes its view model through the constructor and binds its XAML to it.
 */
using belnetor.Mde.Next.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class ArtikelMultiSelectPage : ContentPage
	{
		public ArtikelMultiSelectPage (ArtikelMultiSelectViewModel vm)
		{
			InitializeComponent ();
			// Set after InitializeComponent, so the XAML bindings resolve against the given view
			// model.
			BindingContext = vm;
		}

		protected override void OnAppearing()
		{
			base.OnAppearing();
		}
	}
}
