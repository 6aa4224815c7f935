/*
 * Builds the tabbed page by loading its XAML-declared layout when the parameterless constructor
 * runs.
 */
using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositiondetailsPage : TabbedPage
    {
        public BelegPositiondetailsPage ()
		{
			InitializeComponent ();
		}
	}
}
