/*
 * Xamarin.Forms page that builds its layout from its XAML and binds it to a view model supplied by
 * the caller.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

using belnetor.Mde.Next.ViewModels;
using belnetor.Mde.Next.Resources;
using belnetor.Mde;

namespace belnetor.Mde.Next.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PpsZeiterfassungBatchStartPage : ContentPage
    {
        public PpsZeiterfassungBatchStartPage(PpsZeitErfassungBatchViewModel vm)
        {
            // Builds the elements declared in the page's XAML; they inherit the binding context
            // set next.
            InitializeComponent();
            BindingContext = vm;
        }
    }
}
