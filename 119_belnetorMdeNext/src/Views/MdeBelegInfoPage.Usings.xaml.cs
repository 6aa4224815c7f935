using Xamarin.Forms;
using Xamarin.Forms.Xaml;
namespace belnetor.Mde.Next.Views;
public partial class MdeBelegInfoPage : ContentPage
{
}
