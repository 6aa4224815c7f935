using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class ErfassungStuecklistenHeadPage : AndroidBackButtonContentPage
    {
    }
}
