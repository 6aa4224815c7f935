/*
 * Part of a Xamarin.Forms page whose parameterless constructor builds the layout defined in XAML.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using belnetor.Mde.Next.ViewModels;

namespace belnetor.Mde.Next.Views
{
    public partial class BelegPositionenPage : ContentPage
    {
        BelegPositionenViewModel viewModel;

        public BelegPositionenPage()
        {
            // Named elements from the XAML exist only after this call.
            InitializeComponent();
        }
    }
}
