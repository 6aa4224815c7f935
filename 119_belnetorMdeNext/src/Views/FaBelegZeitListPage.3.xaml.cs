using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class FaBelegZeitListPage : ContentPage
	{
	}
}
