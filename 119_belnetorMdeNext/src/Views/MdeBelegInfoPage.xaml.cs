/*
 * Page that loads its compiled XAML layout, then binds it to the view model passed in by the
 * caller.
 */
using belnetor.Mde.Next.ViewModels;
using MvvmHelpers;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class MdeBelegInfoPage : ContentPage
	{
		public MdeBelegInfoPage(MdeBelegInfoVewModel vm)
		{
			InitializeComponent();
			// Bindings declared in the XAML take their values from this view model.
			this.BindingContext = vm;
		}
	}
}
