/*
 * Gives the page a parameterless constructor that loads its XAML-defined layout.
 */
using Xamarin.Forms;


namespace belnetor.Mde.Next.Views
{
    public partial class PpsZeiterfassungBatchSelectFaPage : ContentPage
    {
        public PpsZeiterfassungBatchSelectFaPage()
        {
            // Without this call, controls declared in XAML stay unset.
            InitializeComponent();
        }
    }
}
