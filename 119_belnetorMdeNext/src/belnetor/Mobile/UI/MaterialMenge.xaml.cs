using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace belnetor.Mobile.UI {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PositionView : ContentView {
    }
}
