/*
 * Shows a popup with the given message, focusing its YesButton whenever it appears.
 */
using Rg.Plugins.Popup.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class InfoPopUpPage : DialogBasePopUpPage
	{

		public InfoPopUpPage(string message)
		{
			InitializeComponent();

			Message = message;
		}

		protected override void OnAppearing()
		{
			base.OnAppearing();
			// Runs on every appearance, not once at construction.
			YesButton.Focus();
		}


	}
}
