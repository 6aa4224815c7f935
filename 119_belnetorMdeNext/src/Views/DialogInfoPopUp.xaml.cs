/*
 * Builds an informational popup from its compiled XAML layout, then sets Message to the caller's
 * text.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.Controls;

namespace belnetor.Mde.Next.Views
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class DialogInfoPopUp : DialogBasePopUp
	{
		
		public DialogInfoPopUp(string message)
		{
			InitializeComponent();

			Message = message;
		}
	}
}
