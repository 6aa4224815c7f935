/*
 * Main page that turns on its back button before loading its XAML.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
	public partial class MainPage : ContentPage
	{
		public MainPage()
		{
			NavigationPage.SetHasBackButton(this, true);
			InitializeComponent();
		}
	}
}
