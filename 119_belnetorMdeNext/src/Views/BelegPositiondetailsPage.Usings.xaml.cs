using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Data;

using Xamarin.CommunityToolkit.Extensions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Views
{
	public partial class BelegPositiondetailsPage : TabbedPage
	{
	}
}
