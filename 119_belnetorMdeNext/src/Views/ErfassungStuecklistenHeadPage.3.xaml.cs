using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.ViewModels;
using belnetor.Extensions.Tasks;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ErfassungStuecklistenHeadPage : AndroidBackButtonContentPage
    {
    }
}
