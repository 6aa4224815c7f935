/*
 * Constructs the Xamarin.Forms application by loading its XAML markup through InitializeComponent.
 */
using Xamarin.Forms;

namespace belnetor.Mde.Next
{
    public partial class App : Application
    {
        public App()
        {
            InitializeComponent();
        }
    }
}
