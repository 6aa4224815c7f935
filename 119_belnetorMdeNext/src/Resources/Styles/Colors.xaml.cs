using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mde.Next.Resources.Styles {
    partial class Colors {
    }
}
